/*
 * Static helpers shared by the encoder and decoder: four lookups that sort a field into ASCII,
 * BCD, binary or currency encoding by a linear scan of a fixed list, and converters between digit
 * strings, packed BCD and a spaced hex dump for logs. A field may sit in more than one list, so
 * callers set precedence by the order in which they test them.
 */
using System;
using System.Text;

namespace P400DORMENEX
{
  public static class ECRHelper
  {
    public static bool isASCII(ECRField field)
    {
      ECRField[] fields = {ECRField.PPPing,ECRField.PPBaudRate,ECRField.PPSerialBits,ECRField.PPSerialMode,ECRField.PPUndefined,
                          ECRField.EntryMode,ECRField.RRN,ECRField.AuthCode,ECRField.RespCode,ECRField.MerchantID,
                          ECRField.TerminalID,ECRField.CardHolderName,ECRField.ECRRefNo,ECRField.AppName,ECRField.HostName,
                          ECRField.IssuerName,ECRField.Debug,ECRField.VendorId,ECRField.Account,ECRField.IssuerName,ECRField.Debug,
                          ECRField.QRCode,ECRField.Mobile,ECRField.EncryptedPan,ECRField.LottaryID,ECRField.DDTD,
                          ECRField.ISO8583HostIP,ECRField.ISO8583Port,ECRField.ISO8583MsgLen,ECRField.CardType,ECRField.ATC,
                          ECRField.MerchantName,ECRField.ISO8583ConType,ECRField.MerchantIndex,ECRField.BinList
                          };
      foreach (ECRField f in fields)
      {
        if (f == field)
          return true;
      }
      return false;
    }
    public static bool isBCD(ECRField field)
    {
      ECRField[] fields = {ECRField.BatchTotal, ECRField.PAN, ECRField.TraceNumber, ECRField.Time, ECRField.Date, ECRField.ExpiryDate,
                          ECRField.HostRespCode,ECRField.Password
                          };
      foreach (ECRField f in fields)
      {
        if (f == field)
          return true;
      }
      return false;
    }
    public static bool isBinary(ECRField field)
    {
      ECRField[] fields = { ECRField.ISO8583Msg };
      foreach (ECRField f in fields)
      {
        if (f == field)
          return true;
      }
      return false;
    }
    public static bool isCurrency(ECRField field)
    {
      ECRField[] fields = { ECRField.TransAmount, ECRField.AdditionalAmount,ECRField.Fee };
      foreach (ECRField f in fields)
      {
        if (f == field)
          return true;
      }
      return false;
    }
    public static string bytesToHex(byte[] data)
    {
      // Each byte gives two hex digits and a space, upper-cased: { 0x0A, 0xFF } gives "0A FF "
      // with a trailing space.
      StringBuilder sb = new StringBuilder(data.Length * 3);
      foreach (byte b in data)
      {
        sb.Append(Convert.ToString(b, 16).PadLeft(2, '0').PadRight(3, ' '));
      }
      return sb.ToString().ToUpper();
    }
    /// <summary>
    /// Packs two digits per byte. Convert.ToInt32 on a char gives its code ('1' is 0x31); the byte
    /// cast drops the upper nibble after the shift and the mask keeps the low one, so "1234" gives
    /// 0x12 0x34.
    /// </summary>
    public static byte[] strToBcd(string str)
    {
      byte[] data = new byte[str.Length / 2 + str.Length % 2];
      for (int i = 0; i < str.Length / 2; i++)
      {
        int hi = Convert.ToInt32(str[i * 2]);
        int lo = Convert.ToInt32(str[i * 2 + 1]);
        data[i] = (byte)(hi << 4 | (lo & 0x0f));
      }
      // An odd digit count fills the last low nibble with F: "123" gives 0x12 0x3F.
      if (str.Length % 2 == 1)
      {
        int hi = Convert.ToInt32(str[str.Length - 1]);
        data[data.Length - 1] = (byte)(hi << 4 | 0x0f);
      }
      return data;
    }
    public static string bcdToStr(byte[] bytes)
    {
      StringBuilder temp = new StringBuilder(bytes.Length * 2);
      for (int i = 0; i < bytes.Length; i++)
      {
        byte hi = (byte)((bytes[i] & 0xf0) >> 4);
        byte lo = (byte)(bytes[i] & 0x0f);
        // An F nibble, the odd-length filler from strToBcd, reads back as '*', so 0x12 0x3F gives
        // "123*".
        if (hi == 0x0f)
          temp.Append('*');
        else
          temp.Append(hi);
        if (lo == 0x0f)
          temp.Append('*');
        else
          temp.Append(lo);
      }
      return temp.ToString();
    }
  }
}
