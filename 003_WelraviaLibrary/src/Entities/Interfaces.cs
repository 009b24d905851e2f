/*
 * Declares the entity, query and archive contracts and the enums that entity code shares; IQuery
 * turns a query into SQL text through ToSQL, and IArchiveable gives an entity's archive key and
 * table.
 */
using System;

namespace Welravia.Library.Entities
{
    public interface IEntity
    {
    }

    public interface IQuery
    {
        string ToSQL();
    }

    public interface IQueryAction<T> : IQuery
    {
    }

    /// <summary>
    /// An entity that CLibraryUtils.LogEntity can archive.
    /// </summary>
    public interface IArchiveable
    {
        String ArchiveKeyString();
        String ArchiveTable();
    }

    public class CSQLParam
    {
    }

    public enum enArchiveMode
    {
        ChangeListing
    }

    public enum enExpressionType
    {
        WhereCondition,
        BracketOpen,
        BracketClose,
        AndCondition,
        OrCondition
    }

    public enum enExceptionType
    {
    }
}
