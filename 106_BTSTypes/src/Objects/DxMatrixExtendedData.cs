/*
 * Carries only a list of attribute names; the collection is null until assigned.
 */
using System.Collections.Generic;

namespace BTSTypes.Objects
{
    public class DxMatrixExtendedData
    {
        public ICollection<string> Attributes { get; set; }
    }
}
