using System.IO;
using Xunit;

public class VertexTests
{
    [Fact]
    public void Smoke()
    {
        var f = Path.GetTempFileName();
        File.WriteAllText(f, "");
        var ds = new VertexDLL.Vertex().GetData(f);
        Assert.Equal(1, ds.Tables.Count);
    }
}
