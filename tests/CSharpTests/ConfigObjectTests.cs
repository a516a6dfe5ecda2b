using SourceCode.SharePointWorkflowServices2005.ConfigObject;
using Xunit;

public class ConfigObjectTests
{
    [Fact]
    public void NewConfigHasEmptyStages()
    {
        Assert.Equal(0, new Config().Stages.Count);
    }
}
