/*
 * Holds validation rules for one named value: minimum and maximum length, whether it is mandatory,
 * allowed and disallowed characters, and a regular-expression rule.
 */
namespace TransmittalTypes
{
    public class ValidationParameter
    {
        #region Properties

        public string Name { get; set; }

        public int MaxLength { get; set; }

        public int MinLength { get; set; }

        public bool IsMandatory { get; set; }

        public string AllowedCharacters { get; set; }

        public string DisallowedCharacters { get; set; }

        public string RegExpRule { get; set; }
        #endregion
	}
}
