/*
 * Assembles a SELECT statement as text from string fragments. The Add methods only append to
 * lists, and ToString emits them in a fixed order: prefix statements, the select list or *, FROM,
 * joins, WHERE, then ORDER BY. Fragments are inserted verbatim, so each must already be valid SQL.
 * ToString does not clear the lists, so calling it again gives the same text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Welravia.Library.SQL
{
    public class CSQLBuilder
    {
        #region Properties

        public String SelectFrom
        {
            get;
            set;
        }

        #endregion Properties

        #region Variables

        /// <summary>
        /// These are written one per line before SELECT, in insertion order. AddStatementBefore and
        /// AddWithStatement both feed this list, so their output interleaves by call order.
        /// </summary>
        private List<String> _previousStatements = new List<string>();
        private List<String> _whereClauses = new List<string>();
        private List<String> _orderClauses = new List<string>();
        private List<String> _selectClauses = new List<string>();
        private List<String> _joins = new List<string>();

        #endregion Variables

        #region Constructor

        public CSQLBuilder(String selectFrom)
        {
            SelectFrom = selectFrom;
        }

        #endregion Constructor

        #region Methods

        public void AddWhere(String where)
        {
            _whereClauses.Add(where);
        }

        public void AddSelect(String select)
        {
            _selectClauses.Add(select);
        }

        public void AddOrder(String order)
        {
            _orderClauses.Add(order);
        }

        public void AddJoin(String join)
        {
            _joins.Add(join);
        }

        public void AddStatementBefore(String statement)
        {
            _previousStatements.Add(statement);
        }

        /// <summary>
        /// For example, adding A and then B gives "WITH A AS (...)" and then ", B AS (...)" on the
        /// next line, forming one WITH clause. A statement from AddStatementBefore that starts with
        /// "WITH " also counts as the first.
        /// </summary>
        public void AddWithStatement(String name, String statement)
        {
            //Later named subqueries join the first WITH as a comma-separated list.
            _previousStatements.Add((_previousStatements.Any(s => s.StartsWith("WITH ")) ? ", " : "WITH ") + name + " AS (" + statement + ")");
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            //Add any before statements.
            foreach(String stmnt in _previousStatements)
            {
                sb.AppendLine(stmnt);
            }

            sb.Append("SELECT ");
            //Add the select clauses
            if (_selectClauses.Count == 0)
            {
                sb.Append("* ");
            }
            else
            {
                bool first = true;
                foreach(String sc in _selectClauses)
                {
                    if(first)
                    {
                        sb.AppendLine(sc);
                    }
                    else
                    {
                        sb.AppendLine("," + sc);
                    }

                    first = false;
                }
            }
            sb.AppendLine("");

            sb.AppendLine("FROM " + this.SelectFrom + " ");

            //Add the joins
            foreach(String join in _joins)
            {
                sb.AppendLine(join);
            }

            if(_whereClauses.Count > 0)
            {
                // The "1=1" lets every clause take the same AND prefix. Each clause is
                // parenthesized so that an OR inside it stays local: "a=1" and "b=2 OR c=3" give
                // AND (a=1) AND (b=2 OR c=3).
                sb.AppendLine("WHERE 1=1 ");
                foreach (String where in _whereClauses)
                {
                    sb.AppendLine("AND (" + where + ") ");
                }
            }

            //Insert the order by
            if (_orderClauses.Count > 0)
            {
                // Order items go on one line, joined by commas with no spaces, and no newline
                // follows. For example, "a DESC" and "b" give "a DESC,b".
                sb.AppendLine("ORDER BY ");
                bool first = true;
                foreach(String order in _orderClauses)
                {
                    if(!first)
                    {
                        sb.Append(",");
                    }

                    sb.Append(order);

                    first = false;
                }
            }

            return sb.ToString();
        }

        #endregion Methods
    }
}
