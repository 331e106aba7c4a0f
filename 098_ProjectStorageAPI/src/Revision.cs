/*
 * Describes one stored revision of a project. JavaScriptSerializer fills it by property name from
 * the JSON body of Create and Push, from Pull's Revision header, and as list items in
 * GetRevisions, so names must match the service's keys.
 */
using System;
using System.Web;

namespace ProjectStorageAPI
{
    public class Revision
    {
        private string _Updater;
        private DateTime _Created;
        private int _Id;
        private string _ProjectId;
        public string Updater
        {
            get { return _Updater; }    // аксессор
            set { _Updater = value; }   // мутатор
        }
        public DateTime Created
        {
            get { return _Created; }    // аксессор
            set { _Created = value; }   // мутатор
        }
        public int Id
        {
            get { return _Id; }    // аксессор
            set { _Id = value; }   // мутатор
        }
        public string ProjectId
        {
            get { return _ProjectId; }    // аксессор
            set { _ProjectId = value; }   // мутатор
        }
    }
}
