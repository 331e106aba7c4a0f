/*
 * Source kinds with bit-like values 0, 1, 2 and 4; NotSet is the default.
 */
namespace PwdiProjectPresentation.ProjectPresentation
{
    public enum SourceType
    {
        NotSet = 0,
        Local = 1,      
        Connect = 2,
        ProjectWise =4
    }
}
