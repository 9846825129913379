/*
 * Reads a Subversion repository's layout from one recursive "svn list" run and parses the saved
 * output into three maps. These map project names to their path before trunk, each project to its
 * tag folders, and one tag's subtags to their versions. ReadProjs must run first, because ReadTags
 * needs Projs and both tag readers parse StandardOutput. Commit runs svn once per path and
 * overwrites StandardOutput and StandardError, so tag reads after it no longer see the listing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.Text.RegularExpressions;

namespace ToolKit.Version
{
    public class CSvnLister
    {
        public Dictionary<string, string> Projs;
        public Dictionary<string, List<string>> Tags;
        public CSubtags Subtags;

        private string Repository;
        private string StandardOutput;
        private string StandardError;
        public CSvnLister(string Repository)
        {
            this.Repository = Repository;
        }
        public Dictionary<string, string> ReadProjs()
        {
            Projs = new Dictionary<string, string>();
            if (svnlist() == 0)
            {
                projpaths();
            }
            else Console.WriteLine(StandardError);

            return this.Projs;
        }

        public void Commit(Dictionary<string, string> Projects)
        {
            foreach (var proj in Projects.Values)
            {
                if (commit(proj) == 0) Console.WriteLine("commited " + proj);
                else Console.WriteLine(StandardError);
            }

        }

        private int svnlist()
        {
            int retval = 0;

            Process p = new System.Diagnostics.Process();
            p.StartInfo.FileName = "svn";
            // An empty repository adds no target, so svn lists the current directory.
            p.StartInfo.Arguments = "list -R " + (string.IsNullOrEmpty(this.Repository) ? this.Repository : quoteArgument(this.Repository));
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.RedirectStandardOutput = true;
            p.StartInfo.UseShellExecute = false;
            p.Start();
            this.StandardOutput = p.StandardOutput.ReadToEnd();
            this.StandardError = p.StandardError.ReadToEnd();
            p.WaitForExit();
            retval = p.ExitCode;

            return retval;
        }

        private int commit(string path)
        {
            int retval = 0;

            Process p = new System.Diagnostics.Process();
            p.StartInfo.FileName = "svn";
            p.StartInfo.Arguments = "commit -m \"script commit before tagging\" " + quoteArgument(path);
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.RedirectStandardOutput = true;
            p.StartInfo.UseShellExecute = false;
            p.Start();
            this.StandardOutput = p.StandardOutput.ReadToEnd();
            this.StandardError = p.StandardError.ReadToEnd();
            p.WaitForExit();
            retval = p.ExitCode;

            return retval;
        }

        /// <summary>
        /// Wraps the argument in quotes under Windows command-line rules. Backslashes are doubled
        /// only before a quote or the closing quote, and quotes get an escaping backslash. For
        /// example, C:\a b\ becomes "C:\a b\\", and null gives an empty quoted string.
        /// </summary>
        private static string quoteArgument(string arg)
        {
            var sb = new StringBuilder("\"");
            int backslashes = 0;
            foreach (char ch in (arg ?? ""))
            {
                if (ch == '\\')
                {
                    backslashes++;
                }
                else if (ch == '"')
                {
                    sb.Append('\\', backslashes * 2 + 1);
                    sb.Append('"');
                    backslashes = 0;
                }
                else
                {
                    sb.Append('\\', backslashes);
                    sb.Append(ch);
                    backslashes = 0;
                }
            }
            sb.Append('\\', backslashes * 2);
            sb.Append('"');
            return sb.ToString();
        }

        private void projpaths()
        {
            // Carriage returns are stripped because in Multiline mode $ matches only before \n, so
            // lines ending in \r\n would never match.
            var data = this.StandardOutput.Replace("\r", "");
            // The path needs at least one folder before the project name. For example,
            // grp/proj/trunk/ yields proj, while proj/trunk/ alone does not match.
            Regex re = new Regex(@"^.*?/(.+?)/trunk/$", RegexOptions.Multiline);
            var c = re.Matches(data);
            foreach (Match item in c)
            {
                // The value is the matched line shortened by the length of "trunk/". A project
                // name found under two parents makes Add throw on the duplicate key.
                this.Projs.Add(item.Groups[1].Value, item.Groups[0].Value.Left(item.Groups[0].Value.Length - "trunk/".Length)   );
            }
        }

        public Dictionary<string, List<string>> ReadTags()
        {
            this.Tags = new Dictionary<string, List<string>>();
            Regex re=null;
            foreach (var item in this.Projs.Keys)
            {
                this.Tags.Add(item, new List<string>());
                // Tag folders are expected under a singular "tag" folder, one level below the
                // project name.
                re = new Regex(@"^.*?/" + item + "/tag/([^/]+)/$", RegexOptions.Multiline);
                var data = this.StandardOutput.Replace("\r", "");
                var c = re.Matches(data);
                foreach (Match match in c)
                {
                    this.Tags[item].Add(match.Groups[1].Value); // version number
                }

            }
            
            return this.Tags;
        }

        public Dictionary<string, List<string>> ReadSubtags(string MainProj, string MainVers)
        {
            this.Subtags = new CSubtags(MainProj, MainVers);
           
            var data = this.StandardOutput.Replace("\r", "");
            Regex re = new Regex(string.Format(@"^.*/{0}/tag/{1}/subtag/([^/]+)/([^/]+)/$", MainProj, MainVers), RegexOptions.Multiline);
            var matches = re.Matches(data);
            foreach (Match match in matches)
            {
                // Groups subtag versions by subtag name and skips a version already listed for
                // that name.
                if (this.Subtags.Tags.Keys.Contains(match.Groups[1].Value))
                {
                    if(!this.Subtags.Tags[match.Groups[1].Value].Contains(match.Groups[2].Value))
                        this.Subtags.Tags[match.Groups[1].Value].Add(match.Groups[2].Value);

                }    
                else
                {
                    this.Subtags.Tags[match.Groups[1].Value] = new List<string>();
                    this.Subtags.Tags[match.Groups[1].Value].Add(match.Groups[2].Value);
                }
            }

            return this.Subtags.Tags;
        }


        public class CSubtags
        {
            public string MainProj;
            public string MainVersion;
            public Dictionary<string, List<string>> Tags;
            public CSubtags(string MainProj, string MainVersion)
            {
                this.MainProj = MainProj;
                this.MainVersion = MainVersion;
                this.Tags = new Dictionary<string, List<string>>();
            }
        }

        
    }
}
