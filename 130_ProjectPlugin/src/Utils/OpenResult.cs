/*
 * Outcomes of opening a document; Undefined is first, so it is the default value.
 */
namespace ProjectPlugin.Utils
{
    public enum OpenResult
    {
        Undefined,
        IntegrationIsDisabled,
        CannotResolveDocument,
        ConnectedToOtherDatasource,
        Ok,
        Fail,
    }
}
