/*
 * Wrapper and list shapes for JSON: the wrapper list enumerates straight over its instances, and
 * ChangedInstance pairs a change value with the instance as it stood after that change.
 */
using System.Collections;
using System.Collections.Generic;

namespace IssuesProvider
{
    public class InstanceWrapperList : IEnumerable<InstanceWrapper>
    {
        public List<InstanceWrapper> instances { get; set; }

        public IEnumerator<InstanceWrapper> GetEnumerator()
        {
            return instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return instances.GetEnumerator();
        }
    }

    public class ChangedInstanceWrapper
    {
        public ChangedInstance changedInstance { get; set; }
    }

    public class ChangedInstance
    {
        public string change { get; set; }
        public Instance instanceAfterChange { get; set; }
    }
}
