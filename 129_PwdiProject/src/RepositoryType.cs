/*
 * Repository kinds with explicit values 1 to 5, so zero has no name.
 */
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public enum RepositoryType
    {
        Local  = 1,
        PW = 2,
        RevitServer = 3,
        A360 = 4,
        ProjectShare = 5,
    }
}
