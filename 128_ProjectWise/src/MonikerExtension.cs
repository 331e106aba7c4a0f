namespace ProjectWise
{
    /// <summary>
    /// Short hand extension class for Moniker
    /// </summary>
    public static class MonikerExtension
    {
        /// <summary>
        /// A shorthand definition of the Expand to also differentiate query methods as enumeration argument.
        /// </summary>
        /// <param name="moniker"></param>
        /// <param name="resType">Determines the result type of the expanded resources.</param>
        /// <param name="conversionOptions">Defines how short and long forms are converted.</param>
        /// <returns></returns>
        public static string[] Expand(this Moniker moniker,
                                Moniker.ResourceType resType = Moniker.ResourceType.FullDocument,
                                Moniker.ConversionFlags conversionOptions = Moniker.ConversionFlags.Default)
        {
            return moniker.Expand(resType, conversionOptions);
        }

        /// <summary>
        /// A friendly overload of Expand method with conversionOptions and resType swapped 
        /// (make more sense since more people will want to use it this way)
        /// </summary>
        /// <param name="moniker"></param>
        /// <param name="conversionOptions">Defines how short and long forms are converted.</param>
        /// <param name="resType">Determines the result type of the expanded resources.</param>
        /// <returns></returns>
        public static string[] Expand(this Moniker moniker, Moniker.ConversionFlags conversionOptions = Moniker.ConversionFlags.Default,
                                Moniker.ResourceType resType = Moniker.ResourceType.FullDocument)
        {
            return moniker.Expand(resType, conversionOptions);
        }
    }
}
