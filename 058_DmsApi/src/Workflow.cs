namespace DmsApi
{
    /// <summary>
    /// Workflow of the DMS
    /// </summary>
    public class Workflow
    {
        public int Id { get; set; }

        public string Name { get; set; }
    }

    /// <summary>
    /// State of a workflow
    /// </summary>
    public class WorkflowState
    {
        public int Id { get; set; }

        public string Name { get; set; }
    }
}
