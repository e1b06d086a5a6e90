/*
 * Sorts field identifiers into encoding kinds (ASCII text, BCD digits, raw binary, currency) by
 * checking fixed lists, and converts between bytes, hex text and BCD. The command encoder and the
 * message decoder both use these checks to choose how each field value is turned into bytes and
 * back. Each check builds a new array on every call and scans it in order.
 */
using System;
using System.Text;

namespace ELVERIA
{
    public static class ECRHelper
    {
        public static bool isASCII(ECRField field)
        {
            // CardName and Debug are listed twice here, which does not change the result.
            foreach (ECRField f in new ECRField[]{
                ECRField.PPPing,ECRField.PPBaudRate,ECRField.PPSerialBits,ECRField.PPSerialMode,ECRField.PPUndefined,
                ECRField.EntryMode,ECRField.RRN, ECRField.AuthCode, ECRField.RespCode, ECRField.MerchantID,
                ECRField.TerminalID, ECRField.CardHolderName, ECRField.ECRRefNo, ECRField.AppName,
                ECRField.HostName, ECRField.CardName, ECRField.Debug, ECRField.Invoice, ECRField.Account,
                ECRField.CardName, ECRField.Debug, ECRField.QRCode, ECRField.Mobile,
                ECRField.EncryptedPan, ECRField.LottaryID, ECRField.DDTD,
                ECRField.ISO8583HostIP, ECRField.ISO8583Port, ECRField.ISO8583MsgLen, ECRField.CardType, ECRField.ATC, ECRField.MerchantName
            })
            {
                if (f == field) { return true; }
            }
            return false;
        }
        public static bool isBCD(ECRField field)
        {
            foreach (ECRField f in new ECRField[]{
                ECRField.BatchTotal,
                ECRField.PAN, ECRField.TraceNumber, ECRField.Time, ECRField.Date, ECRField.ExpiryDate,
                ECRField.HostRespCode, ECRField.Password
            })
            {
                if (f == field) { return true; }
            }
            return false;
        }
        public static bool isBinary(ECRField field)
        {
            foreach (ECRField f in new ECRField[]{
                ECRField.ISO8583Msg
            })
            {
                if (f == field) { return true; }
            }
            return false;
        }
        public static bool isCurrency(ECRField field)
        {
            foreach (ECRField f in new ECRField[]{
                ECRField.TransAmount, ECRField.AdditionalAmount, ECRField.Fee
            })
            {
                if (f == field) { return true; }
            }
            return false;
        }

        public static string bytesToHex(byte[] data)
        {
            StringBuilder b = new StringBuilder(data.Length * 3);
            foreach (byte c in data)
            {
                // Each byte becomes two hex digits followed by a space, so { 0x0a, 0xff } gives
                // "0A FF " with a trailing space.
                b.Append(Convert.ToString(c, 16).PadLeft(2, '0').PadRight(3, ' '));
            }
            return b.ToString().ToUpper();
        }

        public static byte[] strToBcd(string str)
        {
            // An odd-length string rounds up by one byte to hold the last digit.
            byte[] bcd = new byte[str.Length / 2 + str.Length % 2];
            for (int i = 0; i < str.Length / 2; i++)
            {
                int hi = Convert.ToInt32(str[i * 2]);
                int lo = Convert.ToInt32(str[i * 2 + 1]);
                // The shift takes the whole character code, and the cast keeps only its low
                // nibble, so only the characters 0-9 map to their own value: "12" becomes 0x12.
                bcd[i] = (byte)((hi << 4) | lo & 0x0F);
            }
            if (str.Length % 2 == 1)
            {
                int hi = Convert.ToInt32(str[str.Length - 1]);
                // The leftover digit goes in the high nibble and the low nibble is filled with F,
                // so "123" becomes 12 3F.
                bcd[bcd.Length - 1] = (byte)((hi << 4) | 0x0F);
            }
            return bcd;
        }

        public static string bcdToStr(byte[] bytes)
        {
            StringBuilder temp = new StringBuilder(bytes.Length * 2);
            for (int i = 0; i < bytes.Length; i++)
            {
                byte hi = (byte)((bytes[i] & 0xF0) >> 4);
                byte lo = (byte)(bytes[i] & 0x0F);
                // A nibble of F is shown as '*', so 12 3F decodes to "123*" rather than "123".
                if (hi == 0x0F) { temp.Append('*'); } else { temp.Append(hi); }
                if (lo == 0x0F) { temp.Append('*'); } else { temp.Append(lo); }
            }
            return temp.ToString();
        }

    }
}
