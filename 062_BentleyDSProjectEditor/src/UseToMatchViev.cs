/*
 * Pairs a display Name with a UseToMatch Value in one settable object.
 */
using CivilDataShortcut;

namespace Bentley.DSProjectEditor
{
    public class UseToMatchViev{
        public string Name{get;set;}
        public UseToMatch Value{get;set;}
    }
}
