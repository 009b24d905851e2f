using System;

namespace Welravia.Library.Entities
{
    public class CExpressionHolder
    {
        /// <summary>
        /// The expression this holder holds.
        /// </summary>
        public System.Linq.Expressions.Expression Expression
        {
            get;set;
        }

        /// <summary>
        /// The expected type of the expression.
        /// </summary>
        public Type Type
        {
            get;
            set;
        }

        /// <summary>
        /// This is a sqoppy solution that would be set if the
        /// expression can only be parsed in the target sql.
        /// </summary>
        public Object Other
        {
            get;set;
        }

        /// <summary>
        /// Advance property on how the expression should be used.
        /// </summary>
        public enExpressionType ExpressionType
        {
            get;
            set;
        }
    }
}
