namespace WSGSharp
{
    public enum SortByEnum
    {
    }
}
