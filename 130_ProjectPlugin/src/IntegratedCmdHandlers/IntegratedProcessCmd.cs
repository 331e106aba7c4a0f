/*
 * Four enums list attach choices: color treatment, layer selection, positioning and units.
 */
namespace ProjectPlugin.IntegratedCmdHandlers
{
    public enum AttachColors
    {
        Invert,
        Preserve,
        BlackAndWhite
    }

    public enum AttachLayers
    {
        All,
        Visible,
        Specify
    }

    /// <summary>
    /// Auto_ members position without user input, and Manual_ members take a user-chosen reference
    /// point.
    /// </summary>
    public enum AttachPosition
    {
        Auto_CenterToCenter,
        Auto_OriginToOrigin,
        Auto_SharedCoord,
        Auto_ProjectBaseToProjectBase,
        Manual_Origin,
        Manual_BasePoint,
        Manual_Center
    }

    public enum AttachUnits
    {
        Auto_Detect,
        feet,
        inch,
        meter,
        decimeter,
        centimeter,
        millimeter,
        Custom_factor
    }
}
