/*
 * Holds a project's lock state and creation details as plain get/set properties. GetProjectInfo
 * fills it by deserializing the service's JSON reply with JavaScriptSerializer. The serializer
 * matches JSON keys to these public property names, so renaming a property changes what is read.
 */
using System;
using System.Web;

namespace ProjectStorageAPI
{
    public class ProjectInfo
    {
        private string _ConnectProjectId;
        private bool _Locked; 
        private string _LockedBy;
        /// <summary>
        /// Nullable, unlike CreatedTime, so it can hold no value; the serializer leaves it null
        /// when the JSON has no entry for it.
        /// </summary>
        private DateTime? _LockedTime;
        private DateTime _CreatedTime;
        private string _CreatedBy;

        public string ConnectProjectId
        {
            get { return _ConnectProjectId; }    // аксессор
            set { _ConnectProjectId = value; }   // мутатор
        }
        public bool Locked
        {
            get { return _Locked; }    // аксессор
            set { _Locked = value; }   // мутатор
        }
        public string LockedBy
        {
            get { return _LockedBy; }    // аксессор
            set { _LockedBy = value; }   // мутатор
        }
        public DateTime? LockedTime
        {
            get { return _LockedTime; }    // аксессор
            set { _LockedTime = value; }   // мутатор
        }
        public DateTime CreatedTime
        {
            get { return _CreatedTime; }    // аксессор
            set { _CreatedTime = value; }   // мутатор
        }
        public string CreatedBy
        {
            get { return _CreatedBy; }    // аксессор
            set { _CreatedBy = value; }   // мутатор
        }
    }
}
