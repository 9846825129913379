// Stand-in for the command-line package CommandLineArgumentsParser (namespaces CommandLineParser,
// CommandLineParser.Arguments and CommandLineParser.Exceptions), which is not served here.
// Written from RegExSearchReplace's calls only: "-x value" or "--long value" for a value argument,
// "-x" or "--long" for a switch.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using CommandLineParser.Arguments;
using CommandLineParser.Exceptions;

namespace CommandLineParser {
  public class CommandLineParser {
    public List<Argument> Arguments { get; } = new List<Argument>();
    private object target;

    // Collects the argument attributes on the fields of the object that the parse fills.
    public void ExtractArgumentAttributes(object target) {
      this.target = target;
      foreach (FieldInfo field in target.GetType().GetFields()) {
        foreach (Argument arg in field.GetCustomAttributes(typeof(Argument), false)) {
          arg.Field = field;
          Arguments.Add(arg);
        }
      }
    }

    // Sets the field of each argument given; an absent argument leaves its field as it is.
    public void ParseCommandLine(string[] args) {
      var given = new HashSet<Argument>();
      for (int index = 0; index < args.Length; index++) {
        Argument arg = Arguments.FirstOrDefault(a => args[index] == "-" + a.ShortName || args[index] == "--" + a.LongName);
        if (arg == null)
          throw new CommandLineException("Unknown argument " + args[index]);
        arg.Field.SetValue(target, arg.Parse(args, ref index));
        given.Add(arg);
      }
      Argument missing = Arguments.FirstOrDefault(a => !a.Optional && !given.Contains(a));
      if (missing != null)
        throw new CommandLineException("Argument -" + missing.ShortName + " --" + missing.LongName + " is mandatory");
    }
  }
}

namespace CommandLineParser.Arguments {
  public abstract class Argument : Attribute {
    protected Argument(char shortName, string longName) {
      ShortName = shortName;
      LongName = longName;
    }

    public char ShortName { get; }
    public string LongName { get; }
    public string Description { get; set; }
    public bool Optional { get; set; } = true;
    internal FieldInfo Field;

    // The value for the field; args[index] is the argument's name, a value follows it.
    internal abstract object Parse(string[] args, ref int index);
  }

  [AttributeUsage(AttributeTargets.Field)]
  public class ValueArgumentAttribute : Argument {
    private readonly Type valueType;

    public ValueArgumentAttribute(Type valueType, char shortName, string longName) : base(shortName, longName) {
      this.valueType = valueType;
    }

    internal override object Parse(string[] args, ref int index) {
      string name = args[index];
      if (++index == args.Length)
        throw new CommandLineException("Missing value for " + name);
      try {
        return Convert.ChangeType(args[index], valueType, CultureInfo.InvariantCulture);
      }
      catch (Exception e) when (e is FormatException || e is OverflowException || e is InvalidCastException) {
        throw new CommandLineException("Value " + args[index] + " of " + name + " is not a " + valueType.Name);
      }
    }
  }

  [AttributeUsage(AttributeTargets.Field)]
  public class SwitchArgumentAttribute : Argument {
    private readonly bool value;

    // A switch that is given sets its field to value.
    public SwitchArgumentAttribute(char shortName, string longName, bool value) : base(shortName, longName) {
      this.value = value;
    }

    internal override object Parse(string[] args, ref int index) {
      return value;
    }
  }
}

namespace CommandLineParser.Exceptions {
  public class CommandLineException : Exception {
    public CommandLineException(string message) : base(message) { }
  }
}
