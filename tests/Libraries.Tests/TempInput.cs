using System.IO;

// Writes a test's input into a new temporary folder and returns its path.
static class TempInput
{
    public static string Write(string name, params string[] lines)
    {
        string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        string path = Path.Combine(dir, name);
        File.WriteAllLines(path, lines);
        return path;
    }
}
