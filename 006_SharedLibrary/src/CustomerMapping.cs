/*
 * Pairs a customer's user name with an execution user name and account name read from a database
 * row; the values are read-only and stay empty strings when built with the parameterless
 * constructor.
 */
using System.Data;

namespace SharedLibrary
{
    public class CustomerMapping
    {
        private string userName = "";
        public string UserName
        {
            get { return userName; }
        }

        private string execUserName = "";
        public string ExecUserName
        {
            get { return execUserName; }
        }

        private string execAccountName = "";
        public string ExecAccountName
        {
            get { return execAccountName; }
        }

        public CustomerMapping()
        {
        }

        /// <summary>
        /// A null column gives an empty string; a missing column throws.
        /// </summary>
        public CustomerMapping(DataRow row)
        {
            userName					= row[DatabaseDefinitions.CN_UserName].ToString();
            execUserName					= row[DatabaseDefinitions.CMAP_ExecUserName].ToString();
            execAccountName					= row[DatabaseDefinitions.CMAP_ExecAccountName].ToString();
        }
    }
}
