/*
 * Translates a SqlCeException into the DatabaseException hierarchy. The native error number picks
 * a specific subtype, native error 0 falls through to a mapping based on the HRESULT, and any
 * unmatched code becomes a plain DatabaseException. Every result keeps the original message and
 * wraps the SqlCeException as its inner exception. ThrowDatabaseException throws the mapped
 * exception, and GetDatabaseException returns it for callers that throw it themselves.
 */
using System.Data.SqlServerCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Errors;
using SELVEREN.Common.Storage;

namespace SELVEREN.Common.Data.SqlCe {
    public class SqlCeErrorHandler {
        public void ThrowDatabaseException(SqlCeException sqlCeException) {
            throw GetDatabaseException(sqlCeException);
        }

        public DatabaseException GetDatabaseException(SqlCeException sqlCeException) {
            switch (sqlCeException.NativeError) {
                // With no native error number, the only distinguishing information is the HRESULT.
                case 0:
                    return ProcessSqlHResultError(sqlCeException);
                case 25005:
                    return new NullColumnInvalidException(sqlCeException.Message, sqlCeException);
                case 25008:
                    return new InvalidDatabaseParameterException(sqlCeException.Message, sqlCeException);
                case 25009:
                    return new InvalidDatabasePathException(sqlCeException.Message, sqlCeException);
                case 25010:
                    return new InvalidDatabaseFileNameException(sqlCeException.Message, sqlCeException);
                case 25025:
                    return new ForeignKeyConstraintException(sqlCeException.Message, sqlCeException);
                case 25026:
                    return new PrimaryKeyConstraintException(sqlCeException.Message, sqlCeException);
                case 25011:
                    return new UnknownDatabaseFileFormatException(sqlCeException.Message, sqlCeException);
                case 25016:
                    return new DuplicateRecordException(sqlCeException.Message, sqlCeException);
                case 25035:
                    return new DatabaseFileSharingException(sqlCeException.Message, sqlCeException);
                case 25037:
                    return new DiskFullForDatabaseException(sqlCeException.Message, sqlCeException);
                case 25046:
                    return new DatabaseFileNotFoundException(sqlCeException.Message, sqlCeException);
                case 25114:
                    return new DatabaseFileAlreadyExistsException(sqlCeException.Message, sqlCeException);
                default:
                    return new DatabaseException(sqlCeException.Message, sqlCeException);
            }
        }

        private DatabaseException ProcessSqlHResultError(SqlCeException sqlCeException) {
            // Strips a base from the HRESULT. Values above 2147745792 (0x80040000) have that base
            // subtracted, and others have 262144 (0x40000) subtracted. For example, 0x80040E37
            // becomes 0xE37, which is 3639 (table does not exist), and 0x80040E3F becomes 3647
            // (table already exists).
            int hResult = (uint) sqlCeException.HResult > 2147745792u ? (int) (sqlCeException.HResult - 2147745792L) : sqlCeException.HResult - 262144;

            switch (hResult) {
                case 3639:
                    return new DatabaseTableDoesNotExistException(sqlCeException.Message, sqlCeException);
                case 3647:
                    return new DatabaseTableAlreadyExistsException(sqlCeException.Message, sqlCeException);
                default:
                    return new DatabaseException(sqlCeException.Message, sqlCeException);
            }
        }
    }
}
