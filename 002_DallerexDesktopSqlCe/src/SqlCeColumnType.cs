/*
 * Describes a column's data type as an OLE DB type code plus two flags, whether the type is long
 * (unbounded) and whether it is fixed-length, and converts that description to and from SQL type
 * names, SqlDbType and DbType values, and the matching .NET type. Each setter first resets the
 * flags and argument count to their defaults and then sets only what the chosen type needs, so the
 * descriptions stay consistent. NumArgs tells a caller how many parenthesized arguments follow the
 * type name, which SqlCeTable uses when it builds CREATE TABLE text. IsValidSqlTypeName checks a
 * full type string, arguments included.
 */
using System;
using System.Text;

namespace Dallerex.DesktopSqlCe
{
    public class SqlCeColumnType
    {
        /// <summary>
        /// The defaults describe a plain int: I4, not long, fixed, no arguments.
        /// </summary>
        private OleDbType m_type = OleDbType.I4;
        private bool m_bLong = false;
        private bool m_bFixed = true;
        /// <summary>
        /// How many parenthesized arguments the type name takes: 0 for most types, 1 (a length) for
        /// bounded strings and binaries, 2 (precision and scale) for numeric.
        /// </summary>
        private int m_nArgs = 0;

        public SqlCeColumnType()
        {

        }
        /// <summary>
        /// Derives the argument count from the type code: WSTR or BYTES that is not long gets 1,
        /// NUMERIC gets 2, everything else 0. For example, (WSTR, false, false) describes nvarchar
        /// with one length argument, while (WSTR, false, true) is ntext with none. The flags are
        /// stored as given and are not checked against the type.
        /// </summary>
        public SqlCeColumnType(OleDbType oleDbType, bool bFixed, bool bLong)
        {
            m_type = oleDbType;
            m_bFixed = bFixed;
            m_bLong = bLong;

            m_nArgs = 0;
            if (oleDbType == OleDbType.WSTR || oleDbType == OleDbType.BYTES)
            {
                if (!bLong)
                {
                    m_nArgs = 1;
                }
            }
            else if (oleDbType == OleDbType.NUMERIC)
            {
                m_nArgs = 2;
            }
        }

        public OleDbType OleDbType
        {
            get
            {
                return m_type;
            }
        }

        /// <summary>
        /// Gives only the type code's enum name, such as "WSTR", not a SQL type name or its
        /// arguments.
        /// </summary>
        public override string ToString()
        {
            return m_type.ToString();
        }

        /// <summary>
        /// True for the unbounded types, ntext and image, which take no length argument.
        /// </summary>
        public bool IsLong
        {
            get
            {
                return m_bLong;
            }
        }

        /// <summary>
        /// Only the BYTES and WSTR branches of the getters read this flag; for every other type it
        /// stays at its default of true after any setter.
        /// </summary>
        public bool IsFixed
        {
            get
            {
                return m_bFixed;
            }
        }

        /// <summary>
        /// Read by SqlCeTable.NamedCreateCommand to decide whether to append (size),
        /// (precision,scale) or nothing after the type name.
        /// </summary>
        public int NumArgs
        {
            get
            {
                return m_nArgs;
            }
        }

        /// <summary>
        /// Maps the type code to the .NET type of its values; both CY and NUMERIC give decimal, and
        /// the flags make no difference, so image and binary both give byte[]. Codes not listed
        /// throw InvalidOperationException.
        /// </summary>
        public Type Type
        {
            get
            {
                switch (m_type)
                {
                    case OleDbType.BOOL: return typeof(bool);
                    case OleDbType.BYTES: return typeof(byte[]);
                    case OleDbType.CY: return typeof(decimal);
                    case OleDbType.DBTIMESTAMP: return typeof(DateTime);
                    case OleDbType.GUID: return typeof(Guid);
                    case OleDbType.I2: return typeof(Int16);
                    case OleDbType.I4: return typeof(Int32);
                    case OleDbType.I8: return typeof(Int64);
                    case OleDbType.R4: return typeof(float);
                    case OleDbType.R8: return typeof(double);
                    case OleDbType.UI1: return typeof(byte);
                    case OleDbType.WSTR: return typeof(string);
                    case OleDbType.NUMERIC: return typeof(decimal);
                    default:
                        throw new InvalidOperationException("Cannot convert to .NET type: " + m_type.ToString());
                }
            }
        }

        /// <summary>
        /// Maps the code and flags to a SqlDbType; CY becomes Money and NUMERIC becomes Decimal.
        /// Codes with no mapping throw InvalidOperationException.
        /// </summary>
        public System.Data.SqlDbType SqlDbType
        {
            get
            {
                switch (m_type)
                {
                    case OleDbType.BOOL: return System.Data.SqlDbType.Bit;
                    // The long flag is tested before the fixed flag, so a long binary is Image
                    // whatever m_bFixed holds; otherwise fixed gives Binary and variable gives
                    // VarBinary.
                    case OleDbType.BYTES:
                        if (m_bLong)
                        {
                            return System.Data.SqlDbType.Image;
                        }
                        else if (m_bFixed)
                        {
                            return System.Data.SqlDbType.Binary;
                        }
                        return System.Data.SqlDbType.VarBinary;
                    case OleDbType.CY: return System.Data.SqlDbType.Money;
                    case OleDbType.NUMERIC: return System.Data.SqlDbType.Decimal;
                    case OleDbType.DBTIMESTAMP: return System.Data.SqlDbType.DateTime;
                    case OleDbType.GUID: return System.Data.SqlDbType.UniqueIdentifier;
                    case OleDbType.I2: return System.Data.SqlDbType.SmallInt;
                    case OleDbType.I4: return System.Data.SqlDbType.Int;
                    case OleDbType.I8: return System.Data.SqlDbType.BigInt;
                    case OleDbType.R4: return System.Data.SqlDbType.Real;
                    case OleDbType.R8: return System.Data.SqlDbType.Float;
                    case OleDbType.UI1: return System.Data.SqlDbType.TinyInt;
                    // Same order as for binaries: long gives NText, then fixed gives NChar,
                    // otherwise NVarChar.
                    case OleDbType.WSTR:
                        if (m_bLong)
                        {
                            return System.Data.SqlDbType.NText;
                        }
                        else if (m_bFixed)
                        {
                            return System.Data.SqlDbType.NChar;
                        }
                        return System.Data.SqlDbType.NVarChar;
                    default:
                        throw new InvalidOperationException("Cannot convert to SqlDbType: " + m_type.ToString());
                }
            }
            // Resetting all three fields first means a value left from an earlier type, such as
            // m_bLong from NText, never leaks into the new one; each case then overrides only what
            // differs from a fixed, short, argument-free type. SqlDbType values not listed, such
            // as VarChar or Text, throw ArgumentOutOfRangeException with the type code unchanged
            // but the flags already reset.
            set
            {
                m_bLong = false; // the default
                m_bFixed = true; // the default
                m_nArgs = 0; // the default

                switch (value)
                {
                    case System.Data.SqlDbType.BigInt:
                        m_type = OleDbType.I8;
                        break;

                    case System.Data.SqlDbType.Binary:
                        m_type = OleDbType.BYTES;
                        m_nArgs = 1;
                        break;

                    case System.Data.SqlDbType.Bit:
                        m_type = OleDbType.BOOL;
                        break;

                    case System.Data.SqlDbType.DateTime:
                        m_type = OleDbType.DBTIMESTAMP;
                        break;

                    // Decimal takes two arguments, written as (precision,scale) in table scripts.
                    case System.Data.SqlDbType.Decimal:
                        m_type = OleDbType.NUMERIC;
                        m_nArgs = 2;
                        break;

                    case System.Data.SqlDbType.Float:
                        m_type = OleDbType.R8;
                        break;

                    // Image keeps m_bFixed at its default of true; no getter is affected, since
                    // each checks m_bLong first for binaries.
                    case System.Data.SqlDbType.Image:
                        m_type = OleDbType.BYTES;
                        m_bLong = true;
                        break;

                    case System.Data.SqlDbType.Int:
                        m_type = OleDbType.I4;
                        break;

                    case System.Data.SqlDbType.Money:
                        m_type = OleDbType.CY;
                        break;

                    // NChar keeps m_bFixed true with one argument, the fixed length written as
                    // nchar(n).
                    case System.Data.SqlDbType.NChar:
                        m_type = OleDbType.WSTR;
                        m_bFixed = true;
                        m_nArgs = 1;
                        break;

                    case System.Data.SqlDbType.NText:
                        m_type = OleDbType.WSTR;
                        m_bFixed = false;
                        m_bLong = true;
                        break;

                    // NVarChar must clear m_bFixed, otherwise the getters would read it back as
                    // NChar.
                    case System.Data.SqlDbType.NVarChar:
                        m_type = OleDbType.WSTR;
                        m_bFixed = false;
                        m_bLong = false;
                        m_nArgs = 1;
                        break;

                    case System.Data.SqlDbType.Real:
                        m_type = OleDbType.R4;
                        break;

                    case System.Data.SqlDbType.SmallInt:
                        m_type = OleDbType.I2;
                        break;

                    case System.Data.SqlDbType.TinyInt:
                        m_type = OleDbType.UI1;
                        break;

                    case System.Data.SqlDbType.UniqueIdentifier:
                        m_type = OleDbType.GUID;
                        break;

                    // VarBinary is Binary with m_bFixed cleared: varbinary(n) rather than
                    // binary(n).
                    case System.Data.SqlDbType.VarBinary:
                        m_type = OleDbType.BYTES;
                        m_bFixed = false;
                        m_nArgs = 1;
                        break;

                    default:
                        throw new ArgumentOutOfRangeException("Invalid SqlDbType value: " + value.ToString());
                }
            }
        }

        /// <summary>
        /// Maps to the generic DbType values, which are coarser than SqlDbType: long binary becomes
        /// Object and any other binary becomes Binary, whether fixed or not.
        /// </summary>
        public System.Data.DbType DbType
        {
            get
            {
                switch (m_type)
                {
                    case OleDbType.BOOL: return System.Data.DbType.Boolean;
                    case OleDbType.BYTES:
                        if (m_bLong)
                        {
                            return System.Data.DbType.Object;
                        }
                        return System.Data.DbType.Binary;
                    case OleDbType.CY: return System.Data.DbType.Currency;
                    case OleDbType.NUMERIC: return System.Data.DbType.Decimal;
                    case OleDbType.DBTIMESTAMP: return System.Data.DbType.DateTime;
                    case OleDbType.GUID: return System.Data.DbType.Guid;
                    case OleDbType.I2: return System.Data.DbType.Int16;
                    case OleDbType.I4: return System.Data.DbType.Int32;
                    case OleDbType.I8: return System.Data.DbType.Int64;
                    case OleDbType.R4: return System.Data.DbType.Single;
                    case OleDbType.R8: return System.Data.DbType.Double;
                    case OleDbType.UI1: return System.Data.DbType.Byte;
                    // Strings are split only on the fixed flag, with no long check; ntext comes
                    // out as String because every setter here clears m_bFixed for ntext.
                    case OleDbType.WSTR:
                        if (m_bFixed)
                        {
                            return System.Data.DbType.StringFixedLength;
                        }
                        return System.Data.DbType.String;
                    default:
                        throw new InvalidOperationException("Cannot convert to DbType: " + m_type.ToString());
                }
            }
            // Because DbType.Binary always becomes a variable-length binary here, a binary(16)
            // type read out as DbType and written back comes out as varbinary, still with one
            // length argument. Only the listed DbType values are accepted; others throw
            // ArgumentOutOfRangeException after the flags are reset.
            set
            {
                m_bLong = false; // the default
                m_bFixed = true; // the default
                m_nArgs = 0; // the default

                switch (value)
                {
                    case System.Data.DbType.Binary:
                        m_type = OleDbType.BYTES;
                        m_bFixed = false;
                        m_nArgs = 1;
                        break;

                    case System.Data.DbType.Boolean:
                        m_type = OleDbType.BOOL;
                        break;

                    case System.Data.DbType.Byte:
                        m_type = OleDbType.UI1;
                        break;

                    case System.Data.DbType.Currency:
                        m_type = OleDbType.CY;
                        break;

                    case System.Data.DbType.DateTime:
                        m_type = OleDbType.DBTIMESTAMP;
                        break;

                    case System.Data.DbType.Double:
                        m_type = OleDbType.R8;
                        break;

                    case System.Data.DbType.Decimal:
                        m_type = OleDbType.NUMERIC;
                        m_nArgs = 2;
                        break;

                    case System.Data.DbType.Guid:
                        m_type = OleDbType.GUID;
                        break;

                    case System.Data.DbType.Int16:
                        m_type = OleDbType.I2;
                        break;

                    case System.Data.DbType.Int32:
                        m_type = OleDbType.I4;
                        break;

                    case System.Data.DbType.Int64:
                        m_type = OleDbType.I8;
                        break;

                    case System.Data.DbType.Single:
                        m_type = OleDbType.R4;
                        break;

                    case System.Data.DbType.String:
                        m_type = OleDbType.WSTR;
                        m_bFixed = false;
                        m_nArgs = 1;
                        break;

                    case System.Data.DbType.StringFixedLength:
                        m_type = OleDbType.WSTR;
                        m_bFixed = true;
                        m_nArgs = 1;
                        break;

                    default:
                        throw new ArgumentOutOfRangeException("Invalid DbType value: " + value.ToString());
                }
            }
        }

        /// <summary>
        /// Returns the bare type name with no arguments, for example "nvarchar" rather than
        /// "nvarchar(100)"; callers append the arguments according to NumArgs.
        /// </summary>
        public string SqlTypeName
        {
            get
            {
                switch (m_type)
                {
                    case OleDbType.BOOL: return "bit";
                    case OleDbType.BYTES:
                        if (m_bLong)
                        {
                            return "image";
                        }
                        else if (m_bFixed)
                        {
                            return "binary";
                        }
                        return "varbinary";
                    case OleDbType.CY: return "money";
                    case OleDbType.DBTIMESTAMP: return "datetime";
                    case OleDbType.GUID: return "uniqueidentifier";
                    case OleDbType.I2: return "smallint";
                    case OleDbType.I4: return "int";
                    case OleDbType.I8: return "bigint";
                    case OleDbType.NUMERIC: return "numeric";
                    case OleDbType.R4: return "real";
                    case OleDbType.R8: return "float";
                    case OleDbType.UI1: return "tinyint";
                    case OleDbType.WSTR:
                        if (m_bLong)
                        {
                            return "ntext";
                        }
                        else if (m_bFixed)
                        {
                            return "nchar";
                        }
                        return "nvarchar";
                    default:
                        throw new InvalidOperationException("Cannot convert to SQL type name: " + m_type.ToString());
                }
            }
            set
            {
                // The name is lowercased before matching, so "NVarChar" is accepted, but it must
                // be the bare name: "nvarchar(100)" or a name with spaces reaches the default case
                // and throws. A null value throws on ToLower.
                string strType = value.ToLower();
                m_bLong = false; // the default
                m_bFixed = true; // the default
                m_nArgs = 0; // the default

                switch (strType)
                {
                    case "bigint":
                        m_type = OleDbType.I8;
                        break;

                    case "binary":
                        m_type = OleDbType.BYTES;
                        m_nArgs = 1;
                        break;

                    case "bit":
                        m_type = OleDbType.BOOL;
                        break;

                    case "datetime":
                        m_type = OleDbType.DBTIMESTAMP;
                        break;
                    case "real":
                        m_type = OleDbType.R4;
                        break;
                    case "float":
                        m_type = OleDbType.R8;
                        break;
                    // Unlike the SqlDbType setter, this clears m_bFixed for image; the getters
                    // give the same results either way.
                    case "image":
                        m_type = OleDbType.BYTES;
                        m_bLong = true;
                        m_bFixed = false;
                        break;
                    case "int":
                        m_type = OleDbType.I4;
                        break;
                    case "tinyint":
                        m_type = OleDbType.UI1;
                        break;
                    case "money":
                        m_type = OleDbType.CY;
                        break;
                    case "nchar":
                        m_type = OleDbType.WSTR;
                        m_nArgs = 1;
                        break;
                    case "ntext":
                        m_type = OleDbType.WSTR;
                        m_bLong = true;
                        m_bFixed = false;
                        break;
                    case "numeric":
                        m_type = OleDbType.NUMERIC;
                        m_nArgs = 2;
                        break;
                    case "nvarchar":
                        m_type = OleDbType.WSTR;
                        m_bFixed = false;
                        m_nArgs = 1;
                        break;
                    case "smallint":
                        m_type = OleDbType.I2;
                        break;
                    case "varbinary":
                        m_type = OleDbType.BYTES;
                        m_bFixed = false;
                        m_nArgs = 1;
                        break;
                    case "uniqueidentifier":
                        m_type = OleDbType.GUID;
                        break;
                    default:
                        throw new ArgumentOutOfRangeException("Invalid SQL type name: " + value);
                }
            }
        }

        /// <summary>
        /// Returns whether a full type string, arguments included, is one this class can describe;
        /// the string is normalized first and then checked as a bare argument-free type, a bounded
        /// string or binary, or a numeric.
        /// </summary>
        public static bool IsValidSqlTypeName(string strTypeName)
        {
            // In general, the strings are written without any spaces
            // and are in all lowercase.
            
            // Fixed size types like "int" and "datetime" are simply the name.

            // Some types have arguments and the arguments are separated by
            // a comma without any spaces.

            // Numeric types have two arguments which are the number of digits
            // and the number of those digits after the decimal point.
            // So:  "numeric(10,2)" is 10 digits with 8 whole digits and 2 after the decimal point.

            // An unbounded string is always long such as "ntext".

            // A bounded string takes one argument which is the maximum length.
            // Examples: "nchar(50)", "nvarchar(100)"

            // The same applies to binary types.
            // "binary(16)", "varbinary(4000)", "image", etc

            string s = strTypeName.ToLower();
            
            // Remove spaces and other unnecessary characters
            StringBuilder sb = new StringBuilder();
            int i;
            // Characters kept after lowercasing are letters, digits, comma and parentheses;
            // everything else is dropped, so "NVarChar (100)" becomes "nvarchar(100)" and
            // "numeric(10, 2)" becomes "numeric(10,2)".
            string strAlpha = "abcdefghijklmnopqrstuvwxyz0123456789,()";

            for (i = 0; i < s.Length; i++ )
            {
                if (s[i] != ' ')
                {
                    char c = s[i];
                    if (strAlpha.IndexOf(c) != -1)
                    {
                        sb.Append(c);
                    }
                }
            }
            s = sb.ToString();

            // Names that take no arguments must match exactly after normalizing, so "int(4)" fails
            // here and also fails the prefix checks below.
            switch (s)
            {
                // Fixed size types
                case "bigint":
                case "bit":
                case "datetime":
                case "real":
                case "float":
                case "image": // unbounded length binary
                case "int":
                case "tinyint":
                case "money":
                case "ntext": // unbounded length string
                case "smallint":
                case "uniqueidentifier":
                    return true;
            }

            // nchar, nvarchar, binary and varbinary need one length argument inside the first pair
            // of parentheses.
            if (s.StartsWith("nchar") || s.StartsWith("nvarchar") || s.StartsWith("binary") || s.StartsWith("varbinary"))
            {
                // This must be a bounded string or binary data
                int i1 = s.IndexOf("(");
                int i2 = s.IndexOf(")");
                if (i1 == -1 || i2 == -1)
                {
                    return false;
                }
                // A closing parenthesis before the opening one, as in "nchar)5(", is rejected.
                if (i1 > i2)
                {
                    return false;
                }

                // see if the string value in between is a valid number
                string str = s.Substring(i1 + 1, i2 - i1 - 1);
                int n;

                // The length must parse as an integer from 1 to 4000: "nvarchar(4000)" passes,
                // while "nvarchar(0)", "nvarchar(4001)" and "nvarchar()" fail.
                if (int.TryParse(str, out n) && n <= 4000 && n>0)
                {
                    return true;
                }
            }
            else if (s.StartsWith("numeric"))
            {
                // numeric must have an opening parenthesis, a comma and a closing parenthesis in
                // that order; a bare "numeric" fails, since it matched no argument-free type
                // above.
                int i1 = s.IndexOf("(");
                int i2 = s.IndexOf(")");
                int i3 = s.IndexOf(",");

                if (i1 == -1 || i2 == -1 || i3 == -1)
                {
                    return false;
                }
                // The first comma must lie between the parentheses, so "numeric(10)2," is
                // rejected.
                if (i1 >= i3 || i3 >= i2)
                {
                    return false;
                }

                // see if the string value in between is a valid number
                string str1 = s.Substring(i1 + 1, i3 - i1 - 1);
                // For "numeric(10,2)" the first piece is "10" and this one is "2".
                string str2 = s.Substring(i3 + 1, i2 - i3 - 1);
                
                int n1, n2;

                // Precision must be 1..38 and scale must be between 0 and the precision. Example:
                // "numeric(10,2)" and "numeric(10,0)" pass and "numeric(5,6)" fails.
                if (int.TryParse(str1, out n1) && n1 <= 38 && n1 > 0 && int.TryParse(str2, out n2) && n2>=0 && n2<=n1)
                {
                    return true;
                }
            }


            // Any other prefix, or a bounded or numeric type whose arguments fail the checks, ends
            // here.
            return false;
        }
    }; // class SqlCeColumnType
} // namespace Dallerex.DesktopSqlCe
