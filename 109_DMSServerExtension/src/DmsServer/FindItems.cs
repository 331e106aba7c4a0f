// The shared result of an item find (folders found by criteria), counted by the buffers that read it; its body was native.
using System.Runtime.InteropServices;

/// <summary>
/// The results of an item find and the columns they hold, shared by the buffers that read them: the first field is
/// the count of holders (the buffers raise and lower it); the last one frees it.
/// </summary>
public unsafe struct WrappedFindItemsData
{
    public int refCount;
    public _FINDDOC_RESULTS* hResults;
    public _ItemPropertyReference* resultColumns;
    public int uiResultColumnCount;

    /// <summary>Wraps the rows of a find; the wrapper starts with no holder.</summary>
    public static WrappedFindItemsData* Create(_FINDDOC_RESULTS* results, _ItemPropertyReference* columns, int columnCount)
    {
        WrappedFindItemsData* data = (WrappedFindItemsData*)new_delete.operator_new((uint)sizeof(WrappedFindItemsData));
        data->refCount = 0;
        data->hResults = results;
        data->resultColumns = columns;
        data->uiResultColumnCount = columnCount;
        return data;
    }

    /// <summary>Frees the rows, their buffers and the columns (the caller frees the wrapper).</summary>
    public static void Destroy(WrappedFindItemsData* data)
    {
        if (null == data)
            return;
        _FINDDOC_RESULTS* results = data->hResults;
        if (null != results)
        {
            _DMSBUFFER* freed = null;
            for (uint i = 0; i < results->ulCount; i++)
            {
                if (results->pResults[i].hBuffer != freed)
                    Module1.aaApi_DmsDataBufferFree(freed = results->pResults[i].hBuffer);
            }
            new_delete.operator_delete(results->pResults);
            new_delete.operator_delete(results);
        }
        new_delete.operator_delete(data->resultColumns);
        data->hResults = null;
        data->resultColumns = null;
    }
}
