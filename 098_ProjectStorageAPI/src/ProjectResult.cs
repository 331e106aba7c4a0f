/*
 * Carries the outcome of Create, Push and Pull. Status is set on every returned result, Revision
 * only after a 200 reply, and ProjectData only by Pull, as a rewound MemoryStream the caller then
 * owns.
 */
using System.IO;
using System.Net;

namespace ProjectStorageAPI
{
    public class ProjectResult
    {
        private Stream _ProjectData;
        private Revision _Revision; 
        private HttpStatusCode _Status; 
        public Stream ProjectData
        {
            get { return _ProjectData; }    // аксессор
            set { _ProjectData = value; }   // мутатор
        }
        public Revision Revision
        {
            get { return _Revision; }    // аксессор
            set { _Revision = value; }   // мутатор
        }
        public HttpStatusCode Status
        {
            get { return _Status; }    // аксессор
            set { _Status = value; }   // мутатор
        }
    }
}
