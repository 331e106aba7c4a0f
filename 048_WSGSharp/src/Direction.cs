namespace WSGSharp
{
    /// <summary>
    /// Direction of a WSG relationship as seen from the class that holds the related property: forward from the
    /// relationship's source class, backward from its target. The other names are those the entity and operation
    /// classes use for the same two directions.
    /// </summary>
    public enum Direction
    {
        Forward,
        Backward,

        // seen from the source class: the related instances are its targets
        FromClass = Forward,
        ToTargetClass = Forward,
        Many = Forward,
        // an operation request and its response: the request holds the related instances
        Input = Forward,
        Incoming = Forward,
        Both = Forward,
        ReadOnly = Forward,
        TO_DESERIALIZE = Forward,

        // seen from the target class: the related instance is its source
        Back = Backward,
        ToClass = Backward,
        FromTargetClass = Backward,
        One = Backward,
        ParentToChild = Backward,
        WriteOnly = Backward,
        TO_SERIALIZE = Backward
    }
}
