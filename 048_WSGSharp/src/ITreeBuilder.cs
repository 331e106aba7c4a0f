namespace WSGSharp
{
    /// <summary>
    /// Gives the object tree that maps the properties of a class to their WSG names.
    /// </summary>
    internal interface ITreeBuilder
    {
        ObjNode ObjNode { get; }
    }
}
