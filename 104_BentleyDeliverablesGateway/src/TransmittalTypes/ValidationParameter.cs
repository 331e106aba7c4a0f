/*
 * Describes the length limits for a named value and whether that value is mandatory.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class ValidationParameter
    {
        public string Name { get; set; }

        public int MaxLength { get; set; }

        public int MinLength { get; set; }

        public bool IsMandatory { set; get; }
    }
}
