/*
 * Defines two file kinds tied to an incoming package, its main file and its cover letter, each
 * through its own relationship name.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageFile : File
    {
        [RelatedClass("File_IP", "IP", Direction.Many)]
        public IncomingPackage Package { get; set; }
    }

    public class IncomingPackageCoverLetterFile : File
    {
        [RelatedClass("File_IP_CovLet", "IP", Direction.Many)]
        public IncomingPackage Package { get; set; }
    }
}
