/// <summary>
/// Holds an unmanaged function pointer taking a sender, PropertyChangedEventArgs and a native
/// AdapterProjectPropertyPage pointer, together with the page pointer to pass as that third
/// argument. The constructor and SetCallback always set both values together, and ClearCallback
/// nulls both, so a callback never stays paired with another page's pointer.
/// </summary>
internal class CallbackHolder
{
    private unsafe delegate*<object, System.ComponentModel.PropertyChangedEventArgs, Bentley.ProjectWise.ConnectIntegration.AdapterProjectPropertyPage*, void> m_callback;

    private unsafe Bentley.ProjectWise.ConnectIntegration.AdapterProjectPropertyPage* m_pCallbackParam;

    public unsafe CallbackHolder(delegate*<object, System.ComponentModel.PropertyChangedEventArgs, Bentley.ProjectWise.ConnectIntegration.AdapterProjectPropertyPage*, void> callback, Bentley.ProjectWise.ConnectIntegration.AdapterProjectPropertyPage* pCallbackParam)
    {
        this.m_callback = callback;
        this.m_pCallbackParam = pCallbackParam;
    }

    public unsafe void SetCallback(delegate*<object, System.ComponentModel.PropertyChangedEventArgs, Bentley.ProjectWise.ConnectIntegration.AdapterProjectPropertyPage*, void> callback, Bentley.ProjectWise.ConnectIntegration.AdapterProjectPropertyPage* pCallbackParam)
    {
        this.m_callback = callback;
        this.m_pCallbackParam = pCallbackParam;
    }

    public unsafe void ClearCallback()
    {
        this.m_callback = null;
        this.m_pCallbackParam = null;
    }
}
