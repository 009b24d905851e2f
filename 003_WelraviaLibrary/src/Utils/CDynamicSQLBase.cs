/*
 * Turns a LINQ expression tree into a SQL text fragment. GetSQLFromExpression walks the tree in a
 * loop that unwraps casts and lambdas and recurses into operands for logical operators,
 * comparisons, arrays and calls. Members of the lambda parameter become column names. Captured
 * members and other method calls are run at translation time through ExpressionGetValue or
 * ExpressionEvaluate and written as literals, with AppendSQLValue formatting member values. Most
 * of the SQL... helpers are recognized inside an expression by method name and replaced with SQL
 * the translator writes itself. The quoted flag decides whether evaluated string members are put
 * in quotes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Linq.Expressions;
using Welravia.Library.Attributes;
using System.Reflection;
using Welravia.Library.Entities;

namespace Welravia.Library.Utils
{
    public class CDynamicSQLBase
    {
        //Dates are written in ISO 8601, which SQL Server reads the same under any language setting.
        private const string SQLDateFormat = "{0:yyyy-MM-ddTHH:mm:ss.fff}";

        //--------------------------------------------------------------------------------------------------------------------------------------------
        public static string SQLList(params object[] paramArray)
        {
            // GetSQLFromExpression matches a call named SQLList and translates its arguments
            // itself, so this result is only what a direct call gets.
            string Returned = "";
            return Returned;
        }

        /// <summary>
        /// Joins every int of the IEnumerable&lt;int&gt; arguments into one comma list, skipping
        /// arguments of other types. For example, SQLDataList(new[]{1,2}, new List&lt;int&gt;{3})
        /// gives "1,2,3", and no numbers give "". Inside a translated expression the call is run
        /// and its text written without quotes, so it can fill an IN list.
        /// </summary>
        public static string SQLDataList(params object[] paramArray)
        {
            // Stays true until the first number is written, so commas go only between numbers,
            // also across separate arguments.
            bool FirstToken = true;

            StringBuilder Returned = new StringBuilder();

            foreach (object myParam in paramArray)
            {
                if (myParam is IEnumerable<int>)
                {
                    foreach (int mySubParam in (myParam as IEnumerable<int>))
                    {

                        if (!FirstToken)
                        {
                            Returned.Append(",");
                        }
                        Returned.Append(mySubParam);

                        FirstToken = false;
                    }
                }
            }

            return Returned.ToString();
        }

        //--------------------------------------------------------------------------------------------------------------------------------------------
        public static string SQLDesc(params object[] paramArray)
        {
            // A call named SQLDesc is translated by GetSQLFromExpression: SQLDesc(x.Name) on an
            // unmapped property becomes "Name DESC".
            string Returned = "";
            return Returned;
        }

        public static string SQLIn(object field, object list)
        {
            // Builds text of the same shape the translator writes for SQLIn, from ToString:
            // SQLIn("Id", "1,2") gives "Id IN (1,2) ". A null argument leaves its part empty.
            return field?.ToString() + " IN (" + list?.ToString() + ") ";
        }

        public static string SQLNotIn(object field, object list)
        {
            // Example: SQLNotIn("Id", "1,2") gives "NOT Id IN (1,2) ".
            return "NOT " + field?.ToString() + " IN (" + list?.ToString() + ") ";
        }

        public static string SQLIsNull(object field, object value)
        {
            // Example: SQLIsNull("Qty", 0) gives "ISNULL(Qty, 0) "; the translator's own branch
            // writes it without the space after the comma.
            return "ISNULL(" + field?.ToString() + ", " + value?.ToString() + ") ";
        }

        public static string SQLStartsWith(object field, string cond)
        {
            // In a translated expression this call is matched by name and written as a LIKE test,
            // so this return value is only what a direct call gets.
            return "test";
        }

        public static string SQLMax(object field, string fieldName)
        {
            // In a translated expression a call named SQLMax is written as MAX(...) AS ...,
            // independent of this body.
            return "test";
        }

        public static string SQLIF(object cond, object val1, object val2, object name)
        {
            // In a translated expression a call named SQLIF is written as a CASE WHEN ... END,
            // independent of this body.
            return "";
        }



        //--------------------------------------------------------------------------------------------------------------------------------------------
        public static string GetSQLFromExpression(Expression expression, bool quoted)
        {
            // Collects the SQL text. Each case of the loop appends its piece, and most then set
            // myexp to null to end the walk.
            StringBuilder sb = new StringBuilder();
            // Shared by the list-building branches, and reset before each list so the first item
            // gets no leading comma.
            bool isFirstToken = true;

            try
            {
                Expression myexp = expression;
                // The loop only moves on for Convert, Lambda and a member of the lambda parameter,
                // whose Expression is the ParameterExpression that ends it. Every other node
                // writes its SQL, recursing for operands, and stops. A bare parameter yields an
                // empty string.
                while ((myexp != null) && (myexp.NodeType != ExpressionType.Parameter))
                {
                    switch (myexp.NodeType)
                    {
                        case ExpressionType.Convert:
                            // A cast adds nothing to the SQL, so only its operand is walked.
                            myexp = ((UnaryExpression)myexp).Operand;
                            break;
                        case ExpressionType.MemberAccess:
                            MemberExpression me = (MemberExpression)myexp;
                            // Methods and other member kinds read as members are refused, because
                            // only properties and fields can map to a column or a value.
                            if (me.Member.MemberType != MemberTypes.Property && me.Member.MemberType != MemberTypes.Field)
                            {
                                throw new InvalidOperationException("The member '" + me.Member.Name + "' is a " + me.Member.MemberType.ToString() + " but a Property or Field is expected.");
                            }
                            // A member read from a constant, such as a variable captured by the
                            // lambda, is turned into a literal here instead of a column name.
                            if (me.Expression is ConstantExpression)
                            {
                                ConstantExpression ce = (ConstantExpression)me.Expression;
                                // A captured IQuery is embedded through its own ToSQL text instead
                                // of being evaluated as a value.
                                if (ce.Value is IQuery)
                                {
                                    sb.Append(((IQuery)ce.Value).ToSQL());
                                    myexp = null;
                                }
                                else
                                {
                                    // Example: with quoted true, a captured string holding it's is
                                    // written 'it''s'.
                                    AppendSQLValue(sb, ExpressionGetValue(me, quoted));
                                    myexp = null;
                                }
                            }
                            else if (me.Expression is ParameterExpression)
                            {
                                // A property of the lambda parameter names a column. The first
                                // CAttributeFieldSetting found supplies the name.
                                CAttributeFieldSetting myfs = null;
                                foreach (object myattr in me.Member.GetCustomAttributes(false))
                                {
                                    if (myattr is CAttributeFieldSetting)
                                    {
                                        myfs = (CAttributeFieldSetting)myattr;
                                        break;
                                    }
                                }
                                if (myfs == null)
                                {
                                    // Without the attribute, the property name itself is the
                                    // column name.
                                    sb.Append(me.Member.Name);
                                }
                                else
                                {
                                    // Example: a property whose attribute has DBFieldName user_id
                                    // is written main.user_id.
                                    sb.Append("main." + myfs.DBFieldName);
                                }
                                // Moving on to the parameter node ends the while loop.
                                myexp = me.Expression;
                                break;
                            }
                            else
                            {
                                //A value read through a captured object is written as the constant values above.
                                sb.Append(" ");
                                AppendSQLValue(sb, ExpressionGetValue(me, quoted));
                                sb.Append(" ");
                                myexp = null;
                            }
                            break;
                        case ExpressionType.Call:
                            MethodCallExpression mce = ((MethodCallExpression)myexp);
                            // Visual Basic string comparisons reach an expression tree as
                            // CompareString(a, b, textCompare). On its own, the call is written as
                            // a = b, and the third argument is not used.
                            if (mce.Method.Name == "CompareString")
                            {
                                sb.AppendLine(GetSQLFromExpression(mce.Arguments[0], quoted) + " = " + GetSQLFromExpression(mce.Arguments[1], quoted));
                                myexp = null;
                            }
                            else if (mce.Method.Name == "SQLList")
                            {
                                // A params call carries its values as one NewArrayInit argument,
                                // which that case joins with commas. For example, SQLList(x.A,
                                // x.B) gives A,B.
                                isFirstToken = true;
                                foreach (Expression myarg in mce.Arguments)
                                {
                                    sb.Append((isFirstToken ? "" : ",") + GetSQLFromExpression(myarg, quoted));
                                    isFirstToken = false;
                                }
                                myexp = null;
                            }
                            else if (mce.Method.Name == "SQLDesc")
                            {
                                isFirstToken = true;
                                foreach (Expression myarg in mce.Arguments)
                                {
                                    // " DESC" follows the text of each argument; the single params
                                    // argument of SQLDesc(x.Name) gives "Name DESC".
                                    sb.Append((isFirstToken ? "" : ",") + GetSQLFromExpression(myarg, quoted) + " DESC");
                                    isFirstToken = false;
                                }
                                myexp = null;

                            }
                            else if (mce.Method.Name.StartsWith("dbo."))
                            {
                                // A method whose name starts with dbo. is written as a SQL
                                // function call with its translated arguments, e.g. dbo.F(a,b),
                                // followed by a line break.
                                sb.Append(mce.Method.Name + "(");
                                isFirstToken = true;
                                foreach (Expression myarg in mce.Arguments)
                                {
                                    sb.Append((isFirstToken ? "" : ",") + GetSQLFromExpression(myarg, quoted));
                                    isFirstToken = false;
                                }
                                sb.AppendLine(")");
                            }
                            else if (mce.Method.Name == "SQLIn")
                            {
                                // Example: SQLIn(x.Id, SQLDataList(ids)) with ids holding 1 and 2
                                // gives "Id IN ( 1,2 ) ", because the SQLDataList call is run and
                                // written bare by the final branch below.
                                sb.Append(GetSQLFromExpression(mce.Arguments[0], quoted) + " IN (" + GetSQLFromExpression(mce.Arguments[1], quoted) + ") ");
                            }
                            else if (mce.Method.Name == "SQLNotIn")
                            {
                                sb.Append("NOT " + GetSQLFromExpression(mce.Arguments[0], quoted) + " IN (" + GetSQLFromExpression(mce.Arguments[1], quoted) + ") ");
                            }
                            else if (mce.Method.Name == "SQLIsNull")
                            {
                                // Example: SQLIsNull(x.Qty, 0) gives ISNULL(Qty,0) followed by the
                                // constant's ForceString text.
                                sb.Append("ISNULL(" + GetSQLFromExpression(mce.Arguments[0], quoted) + "," + GetSQLFromExpression(mce.Arguments[1], quoted) + ") ");
                            }
                            else if (mce.Method.Name == "SQLIF")
                            {
                                // The arguments are condition, then-value, else-value and alias.
                                // The alias goes through the same translation, so a string literal
                                // comes out in quotes, and an alias that yields empty text adds no
                                // AS.
                                string name = GetSQLFromExpression(mce.Arguments[3], quoted);
                                if (name.Length > 0)
                                {
                                    name = " AS " + name;
                                }
                                sb.Append("CASE WHEN " + GetSQLFromExpression(mce.Arguments[0], quoted) + " THEN " + GetSQLFromExpression(mce.Arguments[1], quoted) + " ELSE " + GetSQLFromExpression(mce.Arguments[2], quoted) + " END " + name);
                            }
                            else if (mce.Method.Name == "SQLStartsWith")
                            {
                                // The prefix is translated first; if its text is empty, nothing is
                                // written at all.
                                string myVal = GetSQLFromExpression(mce.Arguments[1], quoted);
                                if (myVal.Length > 0)
                                {
                                    // '#', bare or quoted, stands for any digit and becomes LIKE
                                    // '[0-9]%'.
                                    if (myVal == "#" || myVal == "'#'")
                                    {
                                        sb.Append(GetSQLFromExpression(mce.Arguments[0], quoted) + " LIKE '[0-9]%'");
                                    }
                                    else
                                    {
                                        // Other prefixes are joined with % in SQL: a prefix 'ab'
                                        // gives Name LIKE 'ab'+'%'.
                                        sb.Append(GetSQLFromExpression(mce.Arguments[0], quoted) + " LIKE " + myVal + "+'%'");
                                    }
                                }
                            }
                            else if (mce.Method.Name == "SQLMax")
                            {
                                // quoted is forced to false so that a captured string variable
                                // used as the alias is written bare, e.g. MAX(Price) AS MaxPrice.
                                // A string literal still gets quotes from the Constant case.
                                sb.Append("MAX(" + GetSQLFromExpression(mce.Arguments[0], false) + ") AS " + GetSQLFromExpression(mce.Arguments[1], false));
                            }
                            else
                            {
                                // Any other call is run now, at translation time, and its result
                                // written as a literal. Dates are written in the invariant ISO
                                // format and strings in quotes with inner quotes doubled. The text
                                // of SQLDataList is written bare so it stays a number list, and
                                // anything else goes through ToString.
                                object MethodValue = ExpressionEvaluate(mce);
                                if ((MethodValue is DateTime) || (MethodValue is String))
                                {
                                    if (mce.Method.Name != "SQLDataList")
                                    { sb.Append(" '" + (MethodValue is DateTime ? string.Format(System.Globalization.CultureInfo.InvariantCulture, SQLDateFormat, MethodValue) : CLibraryUtils.ForceString(MethodValue).Replace("'", "''")) + "' "); }
                                    else
                                    { sb.Append(" " + MethodValue + " "); }
                                }
                                else
                                {
                                    sb.Append(" " + MethodValue + " ");
                                }
                                myexp = null;
                                break;
                            }
                            myexp = null;
                            break;
                        case ExpressionType.And:
                        case ExpressionType.AndAlso:

                            // Both & and && become AND, and | and || become OR. Each pair is put
                            // in parentheses so that nesting keeps its grouping, e.g. (a AND (b OR
                            // c)).
                            sb.AppendLine("(" + GetSQLFromExpression(((BinaryExpression)myexp).Left, quoted) + " AND " + GetSQLFromExpression(((BinaryExpression)myexp).Right, quoted) + ") ");
                            myexp = null;
                            break;
                        case ExpressionType.Or:
                        case ExpressionType.OrElse:

                            sb.AppendLine("(" + GetSQLFromExpression(((BinaryExpression)myexp).Left, quoted) + " OR " + GetSQLFromExpression(((BinaryExpression)myexp).Right, quoted) + ") ");
                            myexp = null;
                            break;
                        case ExpressionType.Equal:
                        case ExpressionType.GreaterThan:
                        case ExpressionType.GreaterThanOrEqual:
                        case ExpressionType.LessThan:
                        case ExpressionType.LessThanOrEqual:
                        case ExpressionType.NotEqual:

                            // Maps the six comparison kinds to SQL operators, writing NotEqual as
                            // <>.
                            string Op = (myexp.NodeType == ExpressionType.Equal ? "=" : (myexp.NodeType == ExpressionType.GreaterThan ? ">" : (myexp.NodeType == ExpressionType.GreaterThanOrEqual ? ">=" : (myexp.NodeType == ExpressionType.LessThan ? "<" : (myexp.NodeType == ExpressionType.LessThanOrEqual ? "<=" : (myexp.NodeType == ExpressionType.NotEqual ? "<>" : " INVALID_OPERATOR"))))));
                            // The right side is translated first because its text chooses the
                            // operator and the Visual Basic path below.
                            string RightVal = GetSQLFromExpression(((BinaryExpression)myexp).Right, quoted);

                            //A null value is written empty: SQL compares with it through IS NULL.
                            if (RightVal.Trim().Length == 0 && (myexp.NodeType == ExpressionType.Equal || myexp.NodeType == ExpressionType.NotEqual))
                            {
                                // Op carries a leading space because the left side is written
                                // straight before it: (ParentId IS NULL).
                                Op = (myexp.NodeType == ExpressionType.Equal ? " IS NULL" : " IS NOT NULL");
                            }

                            // Visual Basic turns a = b on strings into CompareString(a, b, ...) =
                            // 0. That form is unfolded so the two strings are compared directly,
                            // e.g. Name='x' or Name<>'x'.
                            if (RightVal.Trim() == "0")
                            {
                                Expression leftexp = ((BinaryExpression)myexp).Left;
                                if (leftexp.NodeType == ExpressionType.Call)
                                {
                                    MethodCallExpression leftmce = ((MethodCallExpression)leftexp);
                                    if (leftmce.Method.Name == "CompareString")
                                    {
                                        sb.AppendLine(GetSQLFromExpression(leftmce.Arguments[0], quoted) + Op + GetSQLFromExpression(leftmce.Arguments[1], quoted));
                                        myexp = null;
                                        break;
                                    }
                                }
                            }

                            // The general form is (Left Op Right) with no spaces added, then a
                            // line break; for example, x.Age >= n gives (Age>= followed by n's
                            // text and ).
                            sb.AppendLine("(" + GetSQLFromExpression(((BinaryExpression)myexp).Left, quoted) + Op + RightVal + ") ");
                            myexp = null;
                            break;
                        case ExpressionType.Constant:
                            // String literals are always quoted with inner quotes doubled,
                            // whatever quoted says. Bools become 1 or 0, and other values go
                            // through ForceString.
                            ConstantExpression myval = (ConstantExpression)myexp;
                            if (myval.Value is string)
                            {
                                sb.Append("'" + CLibraryUtils.ForceString(myval.Value).Replace("'", "''") + "'");
                            }
                            else if (myval.Value is Boolean)
                            {
                                if (CLibraryUtils.ForceBool(myval.Value))
                                {
                                    sb.Append("1");
                                }
                                else
                                {
                                    sb.Append("0");
                                }
                            }
                            else
                            {
                                sb.Append(CLibraryUtils.ForceString(myval.Value));
                            }
                            myexp = null;
                            break;
                        case ExpressionType.NewArrayInit:
                            // Array elements, including the params array of a marker call, are
                            // joined with commas.
                            isFirstToken = true;
                            foreach (Expression myItem in ((NewArrayExpression)myexp).Expressions)
                            {
                                sb.Append((isFirstToken ? "" : ",") + GetSQLFromExpression(myItem, quoted));
                                isFirstToken = false;
                            }
                            myexp = null;
                            break;
                        case ExpressionType.Lambda:
                            // A lambda is replaced by its body, so a whole x => ... predicate can
                            // be passed in.
                            myexp = ((LambdaExpression)myexp).Body;
                            break;
                        case ExpressionType.ConvertChecked:
                            UnaryExpression ce2 = ((UnaryExpression)myexp);
                            // A checked cast is handled like Convert, through a recursive call on
                            // its operand.
                            sb.Append(GetSQLFromExpression(ce2.Operand, quoted));
                            myexp = null;
                            break;
                        case ExpressionType.Negate:
                            UnaryExpression nege = ((UnaryExpression)myexp);
                            // Negating a column or variable is refused. A negative literal reaches
                            // the tree as a constant and passes.
                            throw new Exception("The expression NodeType '" + myexp.NodeType.ToString() + "' is not supported." + nege.Operand.ToString());
                        default:
                            // Any other node kind, such as Add or Not, is refused.
                            throw new Exception("The expression NodeType '" + myexp.NodeType.ToString() + "' is not supported.");
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sb.ToString();

        }

        //--------------------------------------------------------------------------------------------------------------------------------------------
        //Writes a member's value: strings as ExpressionGetValue gives them, bools as 1/0, dates quoted, enums as numbers.
        private static void AppendSQLValue(StringBuilder sb, object myObj)
        {
            if (myObj is String)
            {
                // This text is already quoted when ExpressionGetValue was called with quoted true,
                // and bare otherwise.
                sb.Append(myObj);
            }
            else if (myObj is Boolean)
            {
                if (CLibraryUtils.ForceBool(myObj))
                {
                    sb.Append("1");
                }
                else
                {
                    sb.Append("0");
                }
            }
            else if (myObj is DateTime)
            {
                // This is the same invariant ISO form that the method-call branch uses for dates.
                sb.Append("'" + string.Format(System.Globalization.CultureInfo.InvariantCulture, SQLDateFormat, myObj) + "'");
            }
            else if (myObj is Enum)
            {
                sb.Append(CLibraryUtils.ForceInt(myObj));
            }
            else
            {
                sb.Append(CLibraryUtils.ForceString(myObj));
            }
        }

        //--------------------------------------------------------------------------------------------------------------------------------------------
        public static object ExpressionEvaluate(MethodCallExpression method)
        {
            // Wraps the call in a parameterless lambda boxed to object, then compiles and runs it.
            // Each use compiles anew. Everything inside the call has to be computable without the
            // translated lambda's parameter, since the new lambda has none.
            Expression<Func<object>> lpr = Expression.Lambda<Func<object>>(
                Expression.Convert(method, typeof(object)));
            Func<object> res = lpr.Compile();
            return res();
        }

        //--------------------------------------------------------------------------------------------------------------------------------------------
        public static object ExpressionGetValue(MemberExpression member, bool quoted)
        {

            // Reads the member's current value the same way, through a compiled parameterless
            // lambda.
            Expression<Func<object>> lpr = Expression.Lambda<Func<object>>(
                Expression.Convert(member, typeof(object)));
            object obj = lpr.Compile()();
            // With quoted set, strings come back in single quotes with inner quotes doubled; a
            // value holding a'b becomes 'a''b'. Other types are returned as they are, for
            // AppendSQLValue to format.
            if (quoted && (obj is String))
            {
                return "'" + CLibraryUtils.ForceString(obj).Replace("'", "''") + "'";
            }
            return obj;
        }


    }



}
