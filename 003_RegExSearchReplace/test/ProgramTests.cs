/*
 * Each test writes an input file, runs the program with an argument string and checks either
 * out.txt or what the program printed. A new instance per test gives each its own folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// Runs RegExSearchReplace.exe under Mono as its user does, in a temporary folder, on files written here.
public class ProgramTests {
  private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

  /// <summary>
  /// A null input writes no in.txt. Standard output is read to its end before WaitForExit, so a
  /// full pipe cannot stall the child.
  /// </summary>
  private string Run(string input, string args) {
    Directory.CreateDirectory(folder);
    if (input != null) File.WriteAllText(Path.Combine(folder, "in.txt"), input);
    var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegExSearchReplace.exe") + "\" " + args) {
      WorkingDirectory = folder, UseShellExecute = false, RedirectStandardOutput = true
    };
    using (Process p = Process.Start(start)) {
      string output = p.StandardOutput.ReadToEnd();
      p.WaitForExit();
      return output;
    }
  }

  private string Output() {
    // Carriage returns are dropped so that Windows line endings compare equal to \n.
    return File.ReadAllText(Path.Combine(folder, "out.txt")).Replace("\r", "");
  }

  [Fact]
  public void ReplacesEveryMatchIgnoringCase() {
    Run("mail Joe@x and ann@y\n", "-i in.txt -o out.txt -s \"(\\w+)@\" -r \"$1 at \"");
    Assert.Equal("mail Joe at x and ann at y\n", Output());
  }

  [Fact]
  public void CaseSensitiveSwitchKeepsOtherCase() {
    // With -c, "Ab" no longer matches "ab".
    Run("Ab ab\n", "-i in.txt -o out.txt -s ab -r x -c");
    Assert.Equal("Ab x\n", Output());
  }

  [Fact]
  public void NumberReplacesOnlyTheFirstMatchesOfEachLine() {
    // With a count of 1, only the first a on each line is replaced.
    Run("a a\na a\n", "--input in.txt --output out.txt --search a --replace x --number 1");
    Assert.Equal("x a\nx a\n", Output());
  }

  [Theory]
  [InlineData("-i in.txt -o out.txt -s a", "Argument -r --replace is mandatory")]
  [InlineData("-i in.txt -o out.txt -s a -r b -x", "Unknown argument -x")]
  [InlineData("-i in.txt -o out.txt -s a -r", "Missing value for -r")]
  [InlineData("-i in.txt -o out.txt -s a -r b -n many", "Value many of -n is not a Int32")]
  public void WrongArgumentsPrintTheErrorAndTheHelp(string args, string error) {
    string output = Run("a\n", args);
    // The error comes first, then a blank line, then the help.
    Assert.StartsWith(error + "\n\n-i --input\t\tinput file\n-o --output\t\toutput file\n", output);
    Assert.Contains("-c --casesensitive\t\tlower- uppercase is not the same\n", output);
    // A rejected command line writes no output file.
    Assert.False(File.Exists(Path.Combine(folder, "out.txt")));
  }

  [Fact]
  public void MissingInputFilePrintsItsMessage() {
    string output = Run(null, "-i nothere.txt -o out.txt -s a -r b");
    Assert.Contains("nothere.txt", output);
    // A missing input gives only its message, with no help text.
    Assert.DoesNotContain("--input", output);
  }
}
