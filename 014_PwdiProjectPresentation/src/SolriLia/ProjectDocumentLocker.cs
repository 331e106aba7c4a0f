/*
 * Sets DenyChangeProject on the given manager when created and clears it on Dispose, for use in a
 * using block.
 */
using System;

namespace SolriLia
{
    public class ProjectDocumentLocker : IDisposable
    {
        private ProjectDocumentManager _pdm;

        public ProjectDocumentLocker(ProjectDocumentManager pdm)
        {
            _pdm = pdm;
            _pdm.DenyChangeProject = true;
        }


        public void Dispose()
        {
            // The flag is a plain bool, not a count, so with nested lockers the inner Dispose
            // already clears it.
            _pdm.DenyChangeProject = false;
        }
    }
}
