/*
 * Carries attribute strings in a settable collection that stays null until it is assigned.
 */
using System.Collections.Generic;

namespace BRIRIBEX.Model.Enum
{
    public class DxMatrixExtendedData
    {
        public ICollection<string> Attributes { get; set; }
    }
}
