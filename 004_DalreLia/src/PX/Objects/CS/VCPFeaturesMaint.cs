/*
 * Derives from FeaturesMaint and adds no members of its own.
 */
using PX.SM;

namespace PX.Objects.CS
{
    public class VCPFeaturesMaint : FeaturesMaint
    {

    }
}
