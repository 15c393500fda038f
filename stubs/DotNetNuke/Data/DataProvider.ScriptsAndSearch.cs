// Stand-in for the platform's data provider (part 021): an SQL script run statement by statement, and a module's search items dropped.
using System;
using System.Text.RegularExpressions;

namespace DotNetNuke.Data
{
    public partial class DataProvider
    {
        public virtual string ExecuteScript(string script)
        {
            var errors = "";
            foreach (var statement in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                var sql = ReplaceTokens(statement).Trim();
                if (sql.Length == 0) continue;
                try
                {
                    Execute(sql);
                }
                catch (Exception ex)
                {
                    errors += ex.Message + Environment.NewLine + sql + Environment.NewLine;
                }
            }
            return errors;
        }

        public virtual void DeleteSearchItems(int moduleId)
        {
            Execute("DELETE FROM SearchItem WHERE ModuleID = @p0", moduleId);
        }
    }
}
