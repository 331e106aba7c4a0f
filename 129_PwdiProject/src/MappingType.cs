/*
 * Two mapping directions with explicit values 1 and 2, so zero has no name.
 */
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public enum MappingType
    {
        DocumentToEnvironment = 1,
        ProjectToDocument = 2,
    }
}
