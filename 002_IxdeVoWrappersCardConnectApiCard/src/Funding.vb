' Defines the shapes that a funding report's JSON is read into, with FundingResponse as the root
' that holds arrays of chargebacks, adjustments, fundings and transactions. FundingResponse.Create
' turns the whole JSON text into that tree in one Json.NET call. Members absent from the JSON stay
' Nothing.
Imports Newtonsoft.Json

Public Class FundingTxn
  ''' <summary>
  ''' The brackets escape Visual Basic keywords so the JSON members named date and type still bind.
  ''' </summary>
  Property [date] As String
  Property parentretref As String
  Property sourcetransactionid As String
  Property [type] As String
  Property respcode As String
  Property fundingtxnid As String
  Property achreturncode As String
  Property currency As String
  Property cardtype As String
  Property retref As String
  Property invoicenumber As String
  ''' <summary>
  ''' Amounts, fees and ids stay as text here, so callers must parse them before doing any
  ''' arithmetic.
  ''' </summary>
  Property amount As String
  Property downgradereasoncodes As String
  Property fundingid As String
  Property cardproc As String
  Property batchid As String
  Property interchangeunitfee As String
  Property authcode As String
  Property plancode As String
  Property authdate As String
  Property cardbrand As String
  Property terminalnumber As String
  Property cardnumber As String
  Property status As String
  Property interchangepercentfee As String
  Property userfields As String
End Class

Public Class Adjustment
  Property fundingmasterid As String
  Property amount As String
  Property datechanged As String
  Property fundingadjustmentid As String
  Property description As String
  Property currency As String
  Property category As String
  Property type As String
  Property dateadded As String
  Property merchid As String
End Class

Public Class Chargeback
  Property depositdate As String
  Property amount As String
  Property transactiondate As String
  Property reasondescription As String
  Property reasoncode As String
  Property datechanged As String
  Property sourcetransactionid As String
  Property transactionamount As String
  Property chargebackdate As String
  Property sequencenumber As String
  Property dateadded As String
  Property merchid As String
  Property authcode As String
  Property fundingmasterid As String
  ''' <summary>
  ''' As an Integer, this field reads 0 when the member is missing, and a non-numeric value makes
  ''' deserialization fail.
  ''' </summary>
  Property fundingchargebackid As Integer
  Property casenumber As String
  Property acquirereferencenumber As String
  Property cardnumber As String
  Property retref As String
  Property invoicenumber As String
End Class

Public Class FundingResponse
  Property fundingmasterid As String
  Property fundingdate As String
  Property chargebacks As Chargeback()
  Property adjustments As Adjustment()
  ''' <summary>
  ''' Being nullable, this reads Nothing when the member is missing or null, not a default date.
  ''' </summary>
  Property datechanged As Date?
  Property fundings As Funding()
  Property merchid As String
  Property txns As FundingTxn()
  Property errormsg As String
  ''' <summary>
  ''' Malformed JSON makes Json.NET throw here rather than return a partly filled object.
  ''' </summary>
  Public Shared Function Create(json As String) As FundingResponse
    Return JsonConvert.DeserializeObject(Of FundingResponse)(json)
  End Function
End Class
