using System.Collections.Generic;
using ProjectPlugin.IssuesResolution;
using Xunit;

namespace ProjectPlugin.Tests
{
    public class IssueIndicatorTests
    {
        // The indicator an issue keeps of its Revit file and elements reads back the file name as written,
        // its ampersand and equals sign too.
        [Fact]
        public void RevitIndicator_ReadsBackAFileNameWithSeparators()
        {
            var written = new RevitIssueIndicator { FileName = "Tower A&B=2.rvt", ElementId = new List<string> { "7", "9" } };
            var read = new RevitIssueIndicator(written.ToString());
            Assert.Equal("Tower A&B=2.rvt", read.FileName);
            Assert.Equal(new List<string> { "7", "9" }, read.ElementId);
        }
    }
}
