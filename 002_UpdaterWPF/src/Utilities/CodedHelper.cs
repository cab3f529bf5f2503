/*
 * Turns dates, integers and text into disguised strings and reads dates and integers back; it also
 * wraps DES encryption. Coded substitutes single characters, and DecodedInter reverses that
 * substitution. CodeDateTime hides each coded date character after a six-character run of coded
 * random digits, producing a 56-character block. GetDateTime reads the date back from fixed
 * offsets in that block, and Decoded reads two such blocks placed back to back. CodedInt32 writes
 * eight-character Base64 fields, which the GetMaxUserValue methods read after a 160-character
 * prefix. Encrypt and Decrypt exchange '+' for a space around Base64.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Updater.WPF.Utilities
{
    public class CodedHelper
    {
        /// <summary>
        /// Serves as the key for the one-argument Encrypt and Decrypt overloads. Its ASCII bytes
        /// become both the DES key and the IV, so it must be exactly eight bytes long.
        /// </summary>
        private static readonly string _sKeyDefault = "CHANGEME";
        /// <summary>
        /// A single shared generator supplies the filler numbers for CodeDateTime and CodedOuter.
        /// </summary>
        private static readonly Random _ro = new Random();

        /// <summary>
        /// 密文转换
        /// </summary>
        /// <param name="i_Str"></param>
        /// <returns></returns>
        public static string Coded( string i_Str )
        {
            // Maps each character on its own. Digits become distinct uppercase letters, and A to F
            // in either case become other uppercase letters; every other character is copied
            // unchanged. The chained ifs cannot map a character twice, because no output letter is
            // tested by a later branch. The output has the same length as the input, and empty
            // input gives an empty result.
            string strCoded = "";

            char[] sArray = i_Str.ToCharArray();

            int i = 0;
            int strLength = i_Str.Length;

            for ( i = 0; i < strLength; i++ )
            {
                if ( sArray[ i ] == '0' )
                {
                    sArray[ i ] = 'S';
                }

                if ( sArray[ i ] == '1' )
                {
                    sArray[ i ] = 'W';
                }

                if ( sArray[ i ] == '2' )
                {
                    sArray[ i ] = 'Q';
                }

                if ( sArray[ i ] == '3' )
                {
                    sArray[ i ] = 'X';
                }

                if ( sArray[ i ] == '4' )
                {
                    sArray[ i ] = 'P';
                }

                if ( sArray[ i ] == '5' )
                {
                    sArray[ i ] = 'M';
                }

                if ( sArray[ i ] == '6' )
                {
                    sArray[ i ] = 'V';
                }

                if ( sArray[ i ] == '7' )
                {
                    sArray[ i ] = 'H';
                }

                if ( sArray[ i ] == '8' )
                {
                    sArray[ i ] = 'I';
                }

                if ( sArray[ i ] == '9' )
                {
                    sArray[ i ] = 'Z';
                }

                // 字母部分转换，不管大小写
                if ( ( sArray[ i ] == 'A' ) || ( sArray[ i ] == 'a' ) )
                {
                    sArray[ i ] = 'T';
                }

                if ( ( sArray[ i ] == 'B' ) || ( sArray[ i ] == 'b' ) )
                {
                    sArray[ i ] = 'Y';
                }

                if ( ( sArray[ i ] == 'C' ) || ( sArray[ i ] == 'c' ) )
                {
                    sArray[ i ] = 'G';
                }

                if ( ( sArray[ i ] == 'D' ) || ( sArray[ i ] == 'd' ) )
                {
                    sArray[ i ] = 'K';
                }

                if ( ( sArray[ i ] == 'E' ) || ( sArray[ i ] == 'e' ) )
                {
                    sArray[ i ] = 'L';
                }

                if ( ( sArray[ i ] == 'F' ) || ( sArray[ i ] == 'f' ) )
                {
                    sArray[ i ] = 'N';
                }

                strCoded += sArray[ i ];
            }

            return strCoded;
        }

        /// <summary>
        /// 密文转换
        /// </summary>
        /// <param name="i_Str"></param>
        /// <returns></returns>
        private static string DecodedInter( string i_Str )
        {
            // Inverts Coded's letters back to digits and uppercase A to F. A lowercase a to f
            // given to Coded therefore comes back uppercase, and lowercase characters pass through
            // because only uppercase letters are tested.
            string strDecoded = "";

            char[] sArray = i_Str.ToCharArray();

            int i = 0;
            int strLength = i_Str.Length;

            for ( i = 0; i < strLength; i++ )
            {
                if ( sArray[ i ] == 'S' )
                {
                    sArray[ i ] = '0';
                }

                if ( sArray[ i ] == 'W' )
                {
                    sArray[ i ] = '1';
                }

                if ( sArray[ i ] == 'Q' )
                {
                    sArray[ i ] = '2';
                }

                if ( sArray[ i ] == 'X' )
                {
                    sArray[ i ] = '3';
                }

                if ( sArray[ i ] == 'P' )
                {
                    sArray[ i ] = '4';
                }

                if ( sArray[ i ] == 'M' )
                {
                    sArray[ i ] = '5';
                }

                if ( sArray[ i ] == 'V' )
                {
                    sArray[ i ] = '6';
                }

                if ( sArray[ i ] == 'H' )
                {
                    sArray[ i ] = '7';
                }

                if ( sArray[ i ] == 'I' )
                {
                    sArray[ i ] = '8';
                }

                if ( sArray[ i ] == 'Z' )
                {
                    sArray[ i ] = '9';
                }

                if ( sArray[ i ] == 'T' )
                {
                    sArray[ i ] = 'A';
                }

                if ( sArray[ i ] == 'Y' )
                {
                    sArray[ i ] = 'B';
                }

                if ( sArray[ i ] == 'G' )
                {
                    sArray[ i ] = 'C';
                }

                if ( sArray[ i ] == 'K' )
                {
                    sArray[ i ] = 'D';
                }

                if ( sArray[ i ] == 'L' )
                {
                    sArray[ i ] = 'E';
                }

                if ( sArray[ i ] == 'N' )
                {
                    sArray[ i ] = 'F';
                }

                strDecoded += sArray[ i ];
            }

            return strDecoded;
        }

        /// <summary>
        /// 对日期进行加密转换
        /// </summary>
        /// <param name="i_Dt"></param>
        /// <returns></returns>
        public static string CodeDateTime(DateTime i_Dt)
        {
            var nYear = i_Dt.Year;
            var nMonth = i_Dt.Month;
            var nDay = i_Dt.Day;

            // Random.Next excludes its upper bound, so each filler lies between 100000 (or 200000)
            // and 999998. Every filler is therefore exactly six digits, which keeps the date
            // characters at the offsets GetDateTime reads.
            var nBase1 = _ro.Next(100000, 999999);
            var nBase2 = _ro.Next(200000, 999999);
            var nBase3 = _ro.Next(200000, 999999);
            var nBase4 = _ro.Next(200000, 999999);
            var nBase5 = _ro.Next(200000, 999999);
            var nBase6 = _ro.Next(200000, 999999);
            var nBase7 = _ro.Next(200000, 999999);
            var nBase8 = _ro.Next(200000, 999999);
            var nBase9 = _ro.Next(200000, 999999);

            var strBase1 = Coded(nBase1.ToString());
            var strBase2 = Coded(nBase2.ToString());
            var strBase3 = Coded(nBase3.ToString());
            var strBase4 = Coded(nBase4.ToString());
            var strBase5 = Coded(nBase5.ToString());
            var strBase6 = Coded(nBase6.ToString());
            var strBase7 = Coded(nBase7.ToString());
            Coded(nBase8.ToString());
            var strBase9 = Coded(nBase9.ToString());

            // Substring(3, 1) needs four characters, so any year below 1000 throws
            // ArgumentOutOfRangeException.
            var strYear = Coded(nYear.ToString());
            var strYear1 = strYear.Substring(0, 1);
            var strYear2 = strYear.Substring(1, 1);
            var strYear3 = strYear.Substring(2, 1);
            var strYear4 = strYear.Substring(3, 1);

            var strMonth = nMonth.ToString();

            // Padding makes the month always contribute two characters; for example, 3 becomes
            // "03". The day is padded the same way below.
            if (strMonth.Length == 1)
            {
                strMonth = "0" + strMonth;
            }

            var strMonth2 = Coded(strMonth);
            var strMonth1 = strMonth2.Substring(0, 1);
            var strMonth2Base = strMonth2.Substring(1, 1);

            var strDay = nDay.ToString();

            if (strDay.Length == 1)
            {
                strDay = "0" + strDay;
            }

            var strDay2 = Coded(strDay);
            var strDay1 = strDay2.Substring(0, 1);
            var strDay2Base = strDay2.Substring(1, 1);

            // The block is eight pairs, each of six filler characters followed by one date
            // character. Year digits sit at offsets 6, 13, 20 and 27, the month at 34 and 41, and
            // the day at 48 and 55, for 56 characters in all.
            return strBase1 + strYear1 + strBase2 + strYear2 + strBase3 + strYear3 + strBase4 + strYear4 + strBase5 +
                   strMonth1 + strBase6 + strMonth2Base + strBase7 + strDay1 + strBase9 + strDay2Base;
        }

        /// <summary>
        /// The "00000" format pads to five digits; for example, 25 becomes "00025". Five UTF-8
        /// bytes encode to eight Base64 characters, which is the field width the GetMaxUserValue
        /// methods read.
        /// </summary>
        public static string CodedInt32( int i_Value )
        {
            var ms = new MemoryStream( Encoding.UTF8.GetBytes( i_Value.ToString( "00000" ) ) );

            ms.Close();

            // ToArray still returns the bytes after Close. The '+' to space swap is undone by the
            // readers before decoding.
            return Convert.ToBase64String( ms.ToArray() ).Replace( "+", " " );
        }

        /// <summary>
        /// Emits seven characters per input character: six coded random digits, then the coded
        /// character itself. For example, "ab" becomes 14 characters.
        /// </summary>
        public static string CodedOuter( string i_Str )
        {
            string strCoded = string.Empty;

            for ( int i = 0; i < i_Str.Length; i++ )
            {
                strCoded = strCoded + Coded( _ro.Next( 200000, 999999 ).ToString() ) +
                           Coded( i_Str.ToCharArray()[ i ].ToString() );
            }

            return strCoded;
        }

        /// <summary>
        /// 解密时间
        /// </summary>
        /// <param name="i_Str"></param>
        /// <param name="i_DtFrom"></param>
        /// <param name="i_DtTo"></param>
        public static void Decoded( string i_Str, out DateTime i_DtFrom, out DateTime i_DtTo )
        {
            // The start date comes from the first 56-character block (flag false, offset 0). The
            // end date comes from the block starting at offset 56 (flag true).
            GetDateTime( i_Str, out i_DtFrom, false );
            GetDateTime( i_Str, out i_DtTo, true );
        }

        private static void GetMacString( string i_Str, out string i_StrMac )
        {
            i_StrMac = string.Empty;

            for ( int i = 0; i < 12; i++ )
            {
                i_StrMac = i_StrMac + DecodedInter( i_Str.ToCharArray()[ 112 + i * 6 ].ToString() );
            }
        }

        /// <summary>
        /// 解密出时间
        /// </summary>
        /// <param name="i_Str"></param>
        /// <param name="i_Dt"></param>
        /// <param name="i_IsFrom"></param>
        public static void GetDateTime( string i_Str, out DateTime i_Dt, bool i_IsFrom )
        {
            // The offsets mirror CodeDateTime's layout, and nCount selects the first or second
            // block. int.Parse throws when the decoded characters are not digits, and the DateTime
            // constructor throws on an impossible month or day.
            int nCount = 0;

            //解至
            if ( i_IsFrom )
            {
                nCount = 56;
            }

            int nYear = int.Parse( DecodedInter( i_Str.Substring( 6 + nCount, 1 ) +
                                                 i_Str.Substring( 13 + nCount, 1 ) +
                                                 i_Str.Substring( 20 + nCount, 1 ) +
                                                 i_Str.Substring( 27 + nCount, 1 ) ) );

            int nMonth = int.Parse( DecodedInter( i_Str.Substring( 34 + nCount, 1 ) +
                                                  i_Str.Substring( 41 + nCount, 1 ) ) );

            int nDay = int.Parse( DecodedInter( i_Str.Substring( 48 + nCount, 1 ) +
                                                i_Str.Substring( 55 + nCount, 1 ) ) );

            i_Dt = new DateTime( nYear, nMonth, nDay );
        }

        #region DES加密&解密

        /// <summary>
        /// DES 加密函数
        /// </summary>
        /// <param name="i_PToEncrypty"></param>
        /// <returns></returns>
        public static string Encrypt( string i_PToEncrypty )
        {
            return Encrypt( i_PToEncrypty, _sKeyDefault );
        }

        /// <summary>
        /// DES 加密函数
        /// </summary>
        /// <param name="i_PToEncrypt"></param>
        /// <param name="i_SKey"></param>
        /// <returns></returns>
        public static string Encrypt( string i_PToEncrypt, string i_SKey )
        {
            // DES is built with both the key and the IV taken from the same ASCII bytes of i_SKey.
            // A key that is not eight bytes makes the Key setter throw.
            using ( DESCryptoServiceProvider des = new DESCryptoServiceProvider() )
            {
                byte[] inputByteArray = Encoding.UTF8.GetBytes( i_PToEncrypt );
                des.Key = Encoding.ASCII.GetBytes( i_SKey );
                des.IV = Encoding.ASCII.GetBytes( i_SKey );

                // 开辟一块内存流
                MemoryStream ms = new MemoryStream();

                using ( CryptoStream cs = new CryptoStream( ms, des.CreateEncryptor(), CryptoStreamMode.Write ) )
                {
                    cs.Write( inputByteArray, 0, inputByteArray.Length );
                    // FlushFinalBlock writes the padded last block; without it the final bytes
                    // would be missing from ms.
                    cs.FlushFinalBlock();

                    //能过ms.ToArray()获取密文然后想怎么处理怎么处理
                    cs.Close();
                }

                ms.Close();

                // Spaces stand in for '+' in the Base64 text, and Decrypt swaps them back.
                return Convert.ToBase64String( ms.ToArray() ).Replace( "+", " " );
            }
        }

        /// <summary>
        /// 返回密文
        /// </summary>
        /// <param name="i_StrEncryptVal"></param>
        /// <returns></returns>
        public static string GetEncryStringFromCipher( string i_StrEncryptVal )
        {
            // Returns the 160-character prefix that comes before the integer fields, and throws
            // when the input is shorter.
            return i_StrEncryptVal.Substring( 0, 160 );
        }

        /// <summary>
        /// 返回密文中的用户数
        /// </summary>
        /// <param name="i_StrEncryptVal"></param>
        /// <returns></returns>
        public static int GetMaxUserValueFromCipher( string i_StrEncryptVal )
        {
            // Reads the eight-character field at offset 160 only when it is fully present, and
            // returns 10 otherwise. Base64 and parse errors are not caught here.
            if ( i_StrEncryptVal.Length >= 168 )
            {
                MemoryStream ms =
                    new MemoryStream( Convert.FromBase64String( i_StrEncryptVal.Substring( 160, 8 ).Replace( " ", "+" ) ) );

                return int.Parse( Encoding.UTF8.GetString( ms.ToArray() ) );
            }

            return 10;
        }

        public static int GetMaxUserValueFromCipherWg( string i_StrEncryptVal )
        {
            // Same as above, for the field at offset 168.
            if ( i_StrEncryptVal.Length >= ( 168 + 8 ) )
            {
                MemoryStream ms =
                    new MemoryStream( Convert.FromBase64String( i_StrEncryptVal.Substring( 168, 8 ).Replace( " ", "+" ) ) );

                return int.Parse( Encoding.UTF8.GetString( ms.ToArray() ) );
            }

            return 10;
        }

        public static int GetMaxUserValueFromCipherWm( string i_StrEncryptVal )
        {
            // Same as above, for the field at offset 176.
            if ( i_StrEncryptVal.Length >= ( 168 + 8 + 8 ) )
            {
                MemoryStream ms =
                    new MemoryStream( Convert.FromBase64String( i_StrEncryptVal.Substring( 176, 8 ).Replace( " ", "+" ) ) );

                return int.Parse( Encoding.UTF8.GetString( ms.ToArray() ) );
            }

            return 10;
        }

        /// <summary>
        /// DES 解密函数
        /// </summary>
        /// <param name="i_PToDecrypt"></param>
        /// <returns></returns>
        public static string Decrypt( string i_PToDecrypt )
        {
            return Decrypt( i_PToDecrypt, _sKeyDefault );
        }

        /// <summary>
        /// DES 解密函数
        /// </summary>
        /// <param name="i_PToDecrypt"></param>
        /// <param name="i_SKey"></param>
        /// <returns></returns>
        public static string Decrypt( string i_PToDecrypt, string i_SKey )
        {
            //从字符串里转化成Byte[]
            try
            {
                // Restores the '+' characters that Encrypt turned into spaces, before Base64
                // decoding.
                byte[] inputByteArray = Convert.FromBase64String( i_PToDecrypt.Replace( " ", "+" ) );

                using ( DESCryptoServiceProvider des = new DESCryptoServiceProvider() )
                {
                    des.Key = Encoding.ASCII.GetBytes( i_SKey );
                    des.IV = Encoding.ASCII.GetBytes( i_SKey );

                    System.IO.MemoryStream ms = new System.IO.MemoryStream();

                    CryptoStream cs = new CryptoStream( ms, des.CreateDecryptor(), CryptoStreamMode.Write );

                    cs.Write( inputByteArray, 0, inputByteArray.Length );

                    try
                    {
                        // Throws when the key is wrong or the data is damaged, because the padding
                        // check fails. The outer catch turns that into an empty string, so an
                        // empty result can mean either failure or empty plaintext.
                        cs.FlushFinalBlock();

                        string str = Encoding.UTF8.GetString( ms.ToArray() );

                        cs.Close();

                        return str;
                    }
                    finally
                    {
                        ms.Close();
                    }
                }
            }
            catch ( System.Exception )
            {
                return string.Empty;
            }
        }

        #endregion

        /// <summary>
        /// 获取SKey
        /// </summary>
        /// <param name="i_IpAddr"></param>
        /// <returns></returns>
        public static string GetSKey( string i_IpAddr )
        {
            // Needs at least six dash-separated fields and joins fields 2, 5, 4 and 1 in that
            // order. For example, "a-b-c-d-e-f" gives "cfeb". Fewer fields throw
            // IndexOutOfRangeException, and two-character fields give the eight characters DES
            // needs.
            string[] strArray = i_IpAddr.Split( '-' );

            return strArray[ 2 ] + strArray[ 5 ] + strArray[ 4 ] + strArray[ 1 ];
        }

        public static string ReadBinaryFile( string i_FileName )
        {
            FileStream fs = new FileStream( i_FileName, FileMode.Open, FileAccess.Read );

            BinaryReader br = new BinaryReader( fs );

            byte[] TestByteValue = new byte[ br.BaseStream.Length ];

            // A single Read call fills the buffer sized to the whole file.
            br.BaseStream.Read( TestByteValue, 0, (int) br.BaseStream.Length );

            br.Close();

            fs.Close();

            string str2 = string.Empty;

            // Each byte becomes the char with the same code (0 to 255), giving one character per
            // byte with no text decoding.
            foreach ( byte b in TestByteValue )
            {
                str2 += ( (char) b ).ToString();
            }

            return str2;
        }
    }
}
