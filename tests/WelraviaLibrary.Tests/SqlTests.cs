/*
 * Checks that lambda expressions over CEPerson turn into SQL text, and that the query action and
 * CSQLBuilder assemble whole statements from their parts. Flat collapses every whitespace run to
 * one space, so the expected strings need not match the generator's line breaks and padding. The
 * expectations pin the entity's mapping: ID reads as main.PersonID, Name as main.Name and the
 * source as tblPerson main.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Text.RegularExpressions;
using Welravia.Library.Entities;
using Welravia.Library.SQL;
using Welravia.Library.Utils;
using Xunit;

namespace WelraviaLibrary.Tests
{
    public class SqlTests
    {
        static string Flat(string sql) { return Regex.Replace(sql, @"\s+", " ").Trim(); }
        static string Sql(Expression<Func<CEPerson, object>> exp) { return Flat(CDynamicSQLBase.GetSQLFromExpression(exp.Body, true)); }

        [Fact]
        public void ExpressionsBecomeSqlOnTheAttributedFields()
        {
            int id = 7;
            string name = "O'Brien";
            var ids = new List<int> { 1, 2, 3 };
            var born = new DateTime(2020, 1, 2, 13, 4, 5);
            var filter = new { Born = born };
            Assert.Equal("(main.PersonID=5)", Sql(p => p.ID == 5));
            Assert.Equal("(main.PersonID<>7)", Sql(p => p.ID != id));
            // A quote inside a string value is doubled in the SQL literal.
            Assert.Equal("(main.Name='O''Brien')", Sql(p => p.Name == name));
            Assert.Equal("((main.PersonID>=1) AND ((main.PersonID<3) OR (main.Name='x') ) )", Sql(p => p.ID >= 1 && (p.ID < 3 || p.Name == "x")));
            // Dates render as ISO text with milliseconds; a member of a captured anonymous object
            // gives the same value as a captured local but with padding spaces, and both forms are
            // pinned exactly.
            Assert.Equal("(main.Born>'2020-01-02T13:04:05.000')", Sql(p => p.Born > born));
            Assert.Equal("(main.Born> '2020-01-02T13:04:05.000' )", Sql(p => p.Born > filter.Born));
            // Comparing with null becomes IS NULL or IS NOT NULL rather than =NULL.
            Assert.Equal("(main.Name IS NULL)", Sql(p => p.Name == null));
            Assert.Equal("(main.Born IS NOT NULL)", Sql(p => p.Born != null));
            // KeywordsCache maps to no database field (NONE in UtilsTests) and on its own comes
            // out as the bare property name.
            Assert.Equal("KeywordsCache", Sql(p => p.KeywordsCache));
            Assert.Equal("main.PersonID IN ( 1,2,3 )", Sql(p => CDynamicSQLBase.SQLIn(p.ID, CDynamicSQLBase.SQLDataList(ids))));
            Assert.Equal("ISNULL(main.Name,'none')", Sql(p => CDynamicSQLBase.SQLIsNull(p.Name, "none")));
            Assert.Equal("CASE WHEN (main.PersonID>3) THEN 1 ELSE 0 END AS 'Big'", Sql(p => CDynamicSQLBase.SQLIF(p.ID > 3, 1, 0, "Big")));
            Assert.Equal("main.Name LIKE 'A'+'%'", Sql(p => CDynamicSQLBase.SQLStartsWith(p.Name, "A")));
            // A "#" prefix is expected to mean any digit, giving the [0-9] class instead of a
            // literal match.
            Assert.Equal("main.Name LIKE '[0-9]%'", Sql(p => CDynamicSQLBase.SQLStartsWith(p.Name, "#")));
            Assert.Equal("MAX(main.PersonID) AS 'Top'", Sql(p => CDynamicSQLBase.SQLMax(p.ID, "Top")));
            Assert.Equal("main.Name DESC", Sql(p => CDynamicSQLBase.SQLDesc(p.Name)));
            // Unary minus has no translation and is expected to throw.
            Assert.Throws<Exception>(() => Sql(p => -p.ID));

            // A query object referenced inside an expression: reading its SelectFrom property
            // renders the whole sub-query, not the property value.
            var sub = new CEntitySimpleQueryAction<CEPerson>();
            sub.AddSelect(p => p.ID);
            var onQuery = Expression.Property(Expression.Constant(sub), "SelectFrom");
            Assert.Equal("SELECT main.PersonID FROM tblPerson main", Flat(CDynamicSQLBase.GetSQLFromExpression(onQuery, true)));
        }

        [Fact]
        public void QueryActionBuildsSelectWhereAndOrder()
        {
            var query = new CEntitySimpleQueryAction<CEPerson>();
            // With no AddSelect calls the select list is every mapped column, the Name column with
            // an alias.
            Assert.False(query.HasCustomSelect());
            Assert.Equal("SELECT main.PersonID ,main.Name AS Name ,main.Born FROM tblPerson main", Flat(query.ToSQL()));

            query.AddWhere(p => p.ID == 1);
            // AddWhere inserts no connective of its own; each AND, OR and bracket is added
            // explicitly and nests exactly as written.
            query.AddSQLOperand(enExpressionType.AndCondition);
            query.AddSQLOperand(enExpressionType.BracketOpen);
            query.AddWhere(p => p.Name == "a");
            query.AddSQLOperand(enExpressionType.OrCondition);
            query.AddWhere(p => p.ID == 2);
            query.AddSQLOperand(enExpressionType.BracketClose);
            query.AddSQLOperand(enExpressionType.AndCondition);
            query.AddWhere(p => p.ID < 9);
            Assert.EndsWith("FROM tblPerson main WHERE (main.PersonID=1) AND ((main.Name='a') OR (main.PersonID=2) ) AND (main.PersonID<9)", Flat(query.ToString()));

            // Custom selects over a custom source are wrapped as a derived table aliased main,
            // with the order clauses outside it.
            var custom = new CEntitySimpleQueryAction<CEPerson> { SelectFrom = "vwPerson main" };
            custom.AddSelect(p => p.ID);
            custom.AddSelect(p => p.Name);
            custom.AddOrderBy(p => p.Name);
            custom.AddOrderBy(p => CDynamicSQLBase.SQLDesc(p.ID));
            Assert.True(custom.HasCustomSelect());
            Assert.Equal("SELECT * FROM (SELECT main.PersonID , main.Name FROM vwPerson main ) main ORDER BY main.Name , main.PersonID DESC", Flat(custom.ToSQL()));
            // The select list is keyed by the rendered column text, in AddSelect order.
            Assert.Equal(new[] { "main.PersonID", "main.Name" }, custom.GetSelectList().Keys);
        }

        [Fact]
        public void SQLBuilderJoinsItsParts()
        {
            // With no selects the builder falls back to SELECT *.
            var empty = new CSQLBuilder("tblA a");
            Assert.Equal("SELECT * FROM tblA a", Flat(empty.ToString()));

            var builder = new CSQLBuilder("tblA a");
            builder.AddWithStatement("x", "SELECT 1 AS One");
            builder.AddWithStatement("y", "SELECT 2 AS Two");
            builder.AddSelect("a.ID");
            builder.AddSelect("b.Name");
            builder.AddJoin("JOIN tblB b ON b.ID = a.ID");
            builder.AddWhere("a.ID > 1");
            builder.AddWhere("b.Name IS NOT NULL");
            builder.AddOrder("a.ID");
            builder.AddOrder("b.Name DESC");
            // WITH parts are comma-separated, selects and orders comma-joined, and WHERE starts
            // with 1=1 with each condition bracketed and ANDed on.
            Assert.Equal("WITH x AS (SELECT 1 AS One) , y AS (SELECT 2 AS Two) SELECT a.ID ,b.Name FROM tblA a JOIN tblB b ON b.ID = a.ID WHERE 1=1 AND (a.ID > 1) AND (b.Name IS NOT NULL) ORDER BY a.ID,b.Name DESC", Flat(builder.ToString()));
        }
    }
}
