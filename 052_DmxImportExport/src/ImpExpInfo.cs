/*
 * Holds one object's import or export result: its type, name, a sorted document list and block and
 * link counts, all cleared together by Reset.
 */
using System.Collections;
using System.Collections.Generic;

namespace DmxImportExport
{
    public class ImpExpInfo
    {
        public ImpExpInfo()
        {

        }
        public void Reset()
        {
            // The parameterless reset falls back to GenericError.
            Reset(ImpExpInfoType.GenericError);
        }

        public void Reset(ImpExpInfoType type)
        {
            infoType = type;
            objName = "";
            documents.Clear();
            blockCount = 0;
            linkCount = 0;
        }

        public ImpExpInfoType infoType;
        public SortedList documents = new SortedList();
        public string objName = "";
        public int blockCount = 0;
        public int linkCount = 0;
    }
}
