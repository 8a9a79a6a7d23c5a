/*
 * Maps SymbolSettings to and from a twelve-column SQL Server Compact row by fixed ordinals. Both
 * Fill overloads write the same columns: one into a new SqlCeUpdatableRecord, the other into the
 * current row of a SqlCeResultSet. GetSymbolSettings reads the columns back from a data reader,
 * including the id column that neither Fill writes. The optional user image spans two columns, its
 * bytes and its format code, and both are always written together.
 */
using System.Data.SqlServerCe;

using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.DataStorage.SqlCe
{
    public class SqlCeSymbolSettingsConverter
    {
        /// <summary>
        /// The ordinals cover 0 through 11 with no gaps; they are listed by name, not by position.
        /// </summary>
        private const int BORDER_COLOR_ORDINAL = 2;
        private const int BORDER_THICKNESS_ORDINAL = 3;
        private const int CLIENT_ID_ORDINAL = 9;
        private const int CUSTOM_IMAGE_FORMAT = 6;
        private const int CUSTOM_IMAGE_ORDINAL = 5;
        private const int FILL_ORDINAL = 1;
        private const int ICON_INDEX_ORDINAL = 7;
        private const int ID_ORDINAL = 0;
        private const int SIMPLE_SYMBOL_TYPE_ORDINAL = 10;
        private const int SYMBOL_SIZE_ORDINAL = 11;
        private const int SYMBOL_TYPE_ORDINAL = 8;
        private const int TRANSPARENCY_ORDINAL = 4;


        /// <summary>
        /// Enum values are stored as Int16 codes. Only the key's ClientId is written; the Id column
        /// is left to the record.
        /// </summary>
        public void Fill(SqlCeUpdatableRecord updatableRecord, SymbolSettings symbolSettings)
        {
            updatableRecord[FILL_ORDINAL] = symbolSettings.Fill;
            updatableRecord[BORDER_COLOR_ORDINAL] = symbolSettings.BorderColor;
            updatableRecord[BORDER_THICKNESS_ORDINAL] = symbolSettings.BorderThickness;
            updatableRecord[TRANSPARENCY_ORDINAL] = symbolSettings.Transparency;
            updatableRecord[ICON_INDEX_ORDINAL] = symbolSettings.IconIndex;
            updatableRecord[SYMBOL_TYPE_ORDINAL] = (short)symbolSettings.SymbolType;
            updatableRecord[CLIENT_ID_ORDINAL] = symbolSettings.Key.ClientId;
            updatableRecord[SIMPLE_SYMBOL_TYPE_ORDINAL] = (short)symbolSettings.SimpleSymbolType;
            updatableRecord[SYMBOL_SIZE_ORDINAL] = (short) symbolSettings.SymbolSize;
            // When there is no image, or GetBytes returns null, the format is stored as 0 and the
            // image column as null. A later read then finds no bytes and leaves UserDefinedImage
            // unset.
            if (symbolSettings.UserDefinedImage != null)
            {
                var imageBits = symbolSettings.UserDefinedImage.GetBytes();
                if (imageBits != null)
                {
                    updatableRecord[CUSTOM_IMAGE_FORMAT] = (short) symbolSettings.UserDefinedImage.StorableImageFormat;
                    updatableRecord[CUSTOM_IMAGE_ORDINAL] = imageBits;
                }
                else
                {
                    updatableRecord[CUSTOM_IMAGE_FORMAT] = (short) 0;
                    updatableRecord[CUSTOM_IMAGE_ORDINAL] = null;
                }
            }
            else
            {
                updatableRecord[CUSTOM_IMAGE_FORMAT] = (short) 0;
                updatableRecord[CUSTOM_IMAGE_ORDINAL] = null;
            }
        }

        /// <summary>
        /// Writes the same columns as the record overload, with text through SetString, counts
        /// through SetInt32 and enum codes through SetInt16.
        /// </summary>
        public void Fill(SqlCeResultSet sqlCeResultSet, SymbolSettings symbolSettings)
        {
            sqlCeResultSet.SetString(FILL_ORDINAL, symbolSettings.Fill);
            sqlCeResultSet.SetString(BORDER_COLOR_ORDINAL, symbolSettings.BorderColor);
            sqlCeResultSet.SetInt32(BORDER_THICKNESS_ORDINAL, symbolSettings.BorderThickness);
            sqlCeResultSet.SetInt32(TRANSPARENCY_ORDINAL, symbolSettings.Transparency);
            sqlCeResultSet.SetInt32(ICON_INDEX_ORDINAL, symbolSettings.IconIndex);
            sqlCeResultSet.SetInt16(SYMBOL_TYPE_ORDINAL, (short)symbolSettings.SymbolType);
            sqlCeResultSet.SetGuid(CLIENT_ID_ORDINAL, symbolSettings.Key.ClientId);
            sqlCeResultSet.SetInt16(SIMPLE_SYMBOL_TYPE_ORDINAL, (short)symbolSettings.SimpleSymbolType);
            sqlCeResultSet.SetInt16(SYMBOL_SIZE_ORDINAL, (short) symbolSettings.SymbolSize);
            if (symbolSettings.UserDefinedImage != null)
            {
                var imageBits = symbolSettings.UserDefinedImage.GetBytes();
                if (imageBits != null)
                {
                    sqlCeResultSet.SetInt16(CUSTOM_IMAGE_FORMAT, (short) symbolSettings.UserDefinedImage.StorableImageFormat);
                    sqlCeResultSet.SetValue(CUSTOM_IMAGE_ORDINAL, imageBits);
                }
                else
                {
                    sqlCeResultSet.SetValue(CUSTOM_IMAGE_FORMAT, (short) 0);
                    sqlCeResultSet.SetValue(CUSTOM_IMAGE_ORDINAL, null);
                }
            }
            else
            {
                sqlCeResultSet.SetValue(CUSTOM_IMAGE_FORMAT, (short) 0);
                sqlCeResultSet.SetValue(CUSTOM_IMAGE_ORDINAL, null);
            }
        }

        /// <summary>
        /// Builds SymbolSettings from a reader. Each enum column is cast directly from its Int16
        /// code through the parser helper.
        /// </summary>
        public SymbolSettings GetSymbolSettings(SqlCeDataReader reader)
        {
            var id = SqlCeAttributeParser.GetIntFromAttribute(reader[ID_ORDINAL]);
            var clientId = SqlCeAttributeParser.GetGuidFromAttribute(reader[CLIENT_ID_ORDINAL]);
            var symbolType = (SymbolType) SqlCeAttributeParser.GetShortFromAttribute(reader[SYMBOL_TYPE_ORDINAL]);
            var simpleSymbolType =
                (SimpleSymbolType) SqlCeAttributeParser.GetShortFromAttribute(reader[SIMPLE_SYMBOL_TYPE_ORDINAL]);
            var iconSize = (IconSize) SqlCeAttributeParser.GetShortFromAttribute(reader[SYMBOL_SIZE_ORDINAL]);
            var symbolSettings = new SymbolSettings
                                     {
                                         Key = new Key(id, clientId),
                                         Fill = SqlCeAttributeParser.GetStringFromAttribute(reader[FILL_ORDINAL]),
                                         BorderColor = SqlCeAttributeParser.GetStringFromAttribute(reader[BORDER_COLOR_ORDINAL]),
                                         BorderThickness = SqlCeAttributeParser.GetIntFromAttribute(reader[BORDER_THICKNESS_ORDINAL]),
                                         Transparency = SqlCeAttributeParser.GetIntFromAttribute(reader[TRANSPARENCY_ORDINAL]),
                                         IconIndex = SqlCeAttributeParser.GetIntFromAttribute(reader[ICON_INDEX_ORDINAL]),
                                         SymbolType = symbolType,
                                         SimpleSymbolType = simpleSymbolType,
                                         SymbolSize = iconSize,
                                     };


            // The "as byte[]" turns DBNull into null, so the format column is read with GetInt16
            // only when image bytes exist. The null image that Fill writes therefore produces no
            // UserDefinedImage.
            var imageBits = reader.GetValue(CUSTOM_IMAGE_ORDINAL) as byte[];
            if (imageBits != null)
            {
                var imageFormat = (StorableImageFormat) System.Enum.ToObject(typeof (StorableImageFormat), reader.GetInt16(CUSTOM_IMAGE_FORMAT));
                var userDefinedImage = new StorableImage(imageBits, imageFormat);
                symbolSettings.UserDefinedImage = userDefinedImage;
            }

            return symbolSettings;
        }
    }
}
