using Welravia.Library.Attributes;
using Welravia.Library.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Welravia.Library.Entities
{
    /// <summary>
    /// A simple expression query action.
    /// </summary>
    public class CEntitySimpleQueryAction<T> : 
        IQueryAction<T> where T : CEntityBase, new()
    {
        #region Properties

        public string SelectFrom
        {
            get;
            set;
        }
        #endregion Properties

        #region Constructor
        /// <summary>
        /// Constructor of expression query action.
        /// </summary>
        public CEntitySimpleQueryAction()
        {
            SelectFrom = (new T()).DBSelectFrom;
            IgnoreUserPermission = false;
        }


        #endregion Constructor

        #region Internal Variables

        private List<CExpressionHolder> _select = new List<CExpressionHolder>();
        private List<CExpressionHolder> _where = new List<CExpressionHolder>();
        private List<CExpressionHolder> _order = new List<CExpressionHolder>();
        private List<CSQLParam> _params = new List<CSQLParam>();

        #endregion Internal Variables

        #region Methods

        public List<CSQLParam> Params
        {
            get
            {
                return _params;
            }
        }

        /// <summary>
        /// If true ignores permissions, if false then applies user permissions via the QueryService.Query().
        /// </summary>
        public Boolean IgnoreUserPermission
        {
            get;
            set;
        }

        /// <summary>
        /// Adds a custom select
        /// IMPORTANT: You need to call .Compile() on the exp before you call AddSelect.
        /// </summary>
        /// <param name="exp"></param>
        public void AddSelect(System.Linq.Expressions.Expression<Func<T, Object>> exp)
        {
            _select.Add(new CExpressionHolder { Expression = exp.Body, Type = typeof(T) });
        }

        /// <summary>
        /// Adds a where expression this merges with the AND init statement.
        /// IMPORTANT: You need to call .Compile() on the exp before you call AddSelect.
        /// </summary>
        /// <param name="exp">A unary, binarty or memeber expression</param>
        public void AddWhere(System.Linq.Expressions.Expression<Func<T, Object>> exp)
        {
            _where.Add(new CExpressionHolder
            {
                Expression = exp.Body,
                Type = typeof(T),
                ExpressionType = enExpressionType.WhereCondition
            });
        }

        /// <summary>
        /// Adds an SQL operand to the where clause.
        /// </summary>
        /// <param name="expType"></param>
        public void AddSQLOperand(enExpressionType expType)
        {
            _where.Add(new CExpressionHolder
            {
                ExpressionType = expType
            });
        }


        public void AddOrderBy(System.Linq.Expressions.Expression<Func<T, Object>> exp)
        {
            _order.Add(new CExpressionHolder
            {
                Expression = exp.Body,
                Type = typeof(T)
            });
        }


        public override string ToString()
        {
            return ToSQL();
        }
        #endregion

        #region IQueryAction Implemetation
        public string ToSQL()
        {
            StringBuilder sb = new StringBuilder();

            bool firstLine = true;
            //Add the default select
            if (_select == null || _select.Count() == 0)
            {
                //since we don't hve the actual data architecture build the sql manually
                sb.AppendLine("SELECT ");
                firstLine = true;
                foreach (System.Reflection.PropertyInfo pInfo in typeof(T).GetProperties())
                {
                    //First get attribute of field
                    CAttributeFieldSetting fieldSetting = null;
                    foreach (var attr in pInfo.GetCustomAttributes(false))
                    {
                        if (attr is CAttributeFieldSetting)
                        {
                            fieldSetting = (CAttributeFieldSetting)attr;
                            break;
                        }
                    }

                    if (fieldSetting != null)
                    {
                        if (!firstLine)
                        {
                            sb.Append(",");
                        }
                        sb.AppendLine(fieldSetting.DBSelectClause);
                        firstLine = false;
                    }
                }
            }
            else
            {
                sb.Append("SELECT ");
                firstLine = true;
                //Add each select by the parameter.
                foreach (CExpressionHolder expHolder in _select)
                {
                    System.Linq.Expressions.Expression exp = expHolder.Expression;
                    if (!firstLine)
                    {
                        sb.Append(", ");
                    }
                    sb.AppendLine(CDynamicSQLBase.GetSQLFromExpression(exp, true));
                    firstLine = false;
                }
            }
            sb.AppendLine("FROM " + this.SelectFrom);


            if (_where.Count() > 0)
            {
                sb.Append("WHERE ");
                firstLine = true;
                //Add all the where(s).
                foreach (CExpressionHolder expHolder in _where)
                {
                    bool lastLine = false;
                    switch (expHolder.ExpressionType)
                    {
                        case enExpressionType.WhereCondition:
                            System.Linq.Expressions.Expression exp = expHolder.Expression;
                            if (!firstLine)
                            {
                                sb.Append(" AND ");
                            }
                            sb.AppendLine(CDynamicSQLBase.GetSQLFromExpression(exp, true));
                            firstLine = false;
                            lastLine = true;
                            break;
                        case enExpressionType.BracketOpen:
                            sb.Append("(");
                            break;
                        case enExpressionType.BracketClose:
                            sb.Append(")");
                            break;
                        case enExpressionType.AndCondition:
                            sb.Append(" AND ");
                            break;
                        case enExpressionType.OrCondition:
                            sb.Append(" OR ");
                            break;
                        default:
                            sb.Append("ERROR: Unhandled expression type: " + expHolder.ExpressionType.ToString());
                            break;
                    }

                    if (!lastLine)
                        firstLine = true;
                }
            }

            //Wrap the whole thing with order
            if (_order.Count() > 0)
            {
                StringBuilder sb1 = new StringBuilder();
                sb1.AppendLine("SELECT * FROM (" + sb.ToString() + ") main");

                firstLine = true;

                //Add the orders
                sb1.Append("ORDER BY ");
                foreach (CExpressionHolder expHolder in _order)
                {
                    System.Linq.Expressions.Expression exp = expHolder.Expression;

                    if (!firstLine)
                    {
                        sb1.Append(", ");
                    }
                    sb1.AppendLine(CDynamicSQLBase.GetSQLFromExpression(exp, false));
                    firstLine = false;
                }
                return sb1.ToString();
            }
            return sb.ToString();
        }

        /// <summary>
        /// Returns true if this query action contains custom select statements.
        /// </summary>
        public bool HasCustomSelect()
        {
            return _select != null && _select.Count() > 0;

        }

        /// <summary>
        /// Returns a dictionary of fields that were selected by a custom select.
        /// </summary>
        public Dictionary<String, Boolean> GetSelectList()
        {
            Dictionary<String, Boolean> res = new Dictionary<string, bool>();
            foreach (CExpressionHolder expHolder in _select)
            {
                System.Linq.Expressions.Expression exp = expHolder.Expression;
                res.Add(CDynamicSQLBase.GetSQLFromExpression(exp, false), true);
            }

            return res;
        }
        #endregion IQueryAction Implementation

    }
}
