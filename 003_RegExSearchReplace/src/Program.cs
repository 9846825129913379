/*
 * Copies a text file line by line to an output file, replacing regular-expression matches in each
 * line. Main calls init to bind the attributed CArgs fields to the parser, then parsing fills them
 * with the file paths, pattern, replacement, case option and match limit. Command-line errors
 * print the message and then help listing each argument.
 */
using System;
using System.Linq;
using System.IO;

using System.Text.RegularExpressions;
using CommandLineParser.Arguments;

using CommandLineParser.Exceptions;

namespace RegExSearchReplace_ {
  class RegExSearchReplace {

    public class CArgs {

      [ValueArgumentAttribute(typeof(string), 'i', "input",
         Description = "input file",
       Optional = false)]
      public string inFile = null;

      [ValueArgumentAttribute(typeof(string), 'o', "output", Description =
       "output file", Optional = false)]
      public string outFile = null;

      [SwitchArgumentAttribute('c', "casesensitive", true,
       Description = "lower- uppercase is not the same",
       Optional = true)]
      public bool CaseSensitiv = false;


      /// <summary>
      /// A value of 0 or less replaces every match; a positive value limits replacements per line,
      /// so -n 1 replaces the first match of each line.
      /// </summary>
      [ValueArgumentAttribute(typeof(int), 'n', "number",
         Description = "the number of founds will be replaced, not all",
       Optional = true)]
      public int Number = 0;

      [ValueArgumentAttribute(typeof(string), 's', "search",
       Description = "regularexpression search-string",
       Optional = false)]
      public string Search = null;

      /// <summary>
      /// Passed to Regex.Replace, so $1 and similar refer to groups captured by the search pattern.
      /// </summary>
      [ValueArgumentAttribute(typeof(string), 'r', "replace",
       Description = "regularexpression replace-string",
       Optional = false)]
      public string Replace = null;
  

    }
    static CommandLineParser.CommandLineParser parser = null;
    static CArgs Args = null;

    static void init() {

      parser = new CommandLineParser.CommandLineParser();
      Args = new CArgs();

      // Extract all argument attributes from the Args object into the
      // CommandLineParser's Arguments collection.
      parser.ExtractArgumentAttributes(Args);
    }

    /// <summary>
    /// Lists only what init extracted into parser.Arguments, one line per argument: "-short
    /// --long", two tabs, description.
    /// </summary>
    static String help() {
      String ret = "";

      foreach (CommandLineParser.Arguments.Argument arg in parser.Arguments) {
        ret = ret + "-" + arg.ShortName + " --" + arg.LongName + "\t\t" + arg.Description + "\n";
      }
      return ret;
    }

    static void Main(string[] args) {
      try {
        init();
        // parse the arguments
        parser.ParseCommandLine(args);

        TextReader info = new StreamReader(Args.inFile);
        // Passing false overwrites an existing output file instead of appending.
        TextWriter dest = new StreamWriter(Args.outFile, false);

        RegexOptions ro = RegexOptions.None;

        // Matching ignores case unless the -c switch set this field.
        if (!Args.CaseSensitiv) {
          ro = ro | RegexOptions.IgnoreCase;
        }
        Regex rex = new Regex(Args.Search, ro);
        String line = null;
        while ((line = info.ReadLine()) != null) {
          String result = null;
          if (Args.Number>0)
            result = rex.Replace(line, Args.Replace, Args.Number);
          else
            result = rex.Replace(line, Args.Replace);
          dest.WriteLine(result);
        }

        dest.Flush();
      }
      catch (CommandLineException e) {
        Console.WriteLine(e.Message);
        Console.WriteLine( "");
        Console.WriteLine(help());
      }
      catch (FileNotFoundException e) {
        Console.WriteLine(e.Message);
      }
      catch (Exception e) {
        Console.WriteLine(e.Message);
      }
    }
  }
}
