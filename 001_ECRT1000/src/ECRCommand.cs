/*
 * Builds an outgoing command frame from fields queued with addField. encode turns each field into
 * a tag-length-value block and puts the class byte 0x01 and the command type in front. encodeField
 * picks how each value is stored: padded ASCII, packed BCD, BCD amounts in minor units, a single
 * byte parsed from hex, or raw bytes. It uses ECRHelper's type lists for this, then adds a
 * two-byte big-endian tag and a BER-style length. Fields go on the wire in the order of the
 * addField calls.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Runtime.Serialization.Formatters.Binary;

namespace ECRT1000
{
  class ECRCommand
  {
    public const byte ClassType = 0x1;
    private byte CommandType;
    private Dictionary<ECRField, object> fields;
    private List<ECRField> fieldOrder;

    public ECRCommand(fnName cmdType)
    {
      CommandType = (byte)cmdType;
      fields = new Dictionary<ECRField, object>();
      fieldOrder = new List<ECRField>();
    }

    public void addField(ECRField type, object value)
    {
      // The dictionary keeps only the latest value per field while fieldOrder keeps every call, so
      // adding the same field twice encodes it twice, both times with the last value.
      fieldOrder.Add(type);
      fields[type] = value;
    }
    public byte[] encode()
    {
      int len = 0;
      ArrayList encodedFields = new ArrayList();

      foreach (ECRField type in fieldOrder)
      {
        ECRLogger.logDebug("Encode", type.ToString());
        byte[] encodedField = encodeField(type, fields[type]);
        ECRLogger.logDebug("Encode", string.Format("values {0}", type == ECRField.Password ? "****" : ECRHelper.bytesToHex(encodedField)));
        len += encodedField.Length;
        encodedFields.Add(encodedField);
      }
      // Two header bytes (class, command) come before the joined fields; with no fields the result
      // is just those two bytes.
      byte[] cmd = new byte[len + 2];
      cmd[0] = ClassType;
      cmd[1] = CommandType;
      int offset = 2;
      foreach (byte[] field in encodedFields)
      {
        Array.Copy(field, 0, cmd, offset, field.Length);
        offset += field.Length;
      }
      return cmd;
    }
    public static byte[] ObjectToByteArray(Object obj)
    {
      BinaryFormatter bf = new BinaryFormatter();
      using (var ms = new MemoryStream())
      {
        bf.Serialize(ms, obj);
        return ms.ToArray();
      }
    }

    /// <summary>
    /// The field-specific branches come before the generic type lists, so RRN, ECRRefNo and Invoice
    /// get zero padding and Password gets 16-digit BCD even though ECRHelper also lists them.
    /// PadLeft never shortens a string, so longer inputs keep their full length.
    /// </summary>
    private byte[] encodeField(ECRField type, object value)
    {
      byte[] data = null;

      if (type == ECRField.ECRRefNo)
      {
        data = System.Text.Encoding.ASCII.GetBytes(((string)value).PadLeft(16, '0'));
      }
      else if (type == ECRField.RRN)
      {
        data = System.Text.Encoding.ASCII.GetBytes(((string)value).PadLeft(12, '0'));
      }
      else if (type == ECRField.TraceNumber)
      {
        // Pads to six digits and keeps the first six, so "42" becomes "000042" (3 BCD bytes) and
        // "1234567" becomes "123456".
        string t = ((string)value).PadLeft(6, '0').Substring(0, 6);
        data = ECRHelper.strToBcd(t);
      }
      else if (type == ECRField.Password)
      {
        data = ECRHelper.strToBcd(((string)value).PadLeft(16, '0'));
      }
      else if (type == ECRField.HostIndex)
      {
        data = new byte[1];
        // Parses the string as hex, so "1A" gives 26 in one byte.
        data[0] = Convert.ToByte((string)value, 16);
      }
      else if (type == ECRField.Invoice)
      {
        data = System.Text.Encoding.ASCII.GetBytes(((string)value).PadLeft(15, '0'));
      }
      else if (ECRHelper.isCurrency(type))
      {
        // Amounts go out in minor units as 12 BCD digits: 12.34 becomes 1234, then "000000001234",
        // then 6 bytes. Rounding to the nearest unit keeps 0.29*100 = 28.999... at 29.
        data = ECRHelper.strToBcd(((long)Math.Round((double)value * 100)).ToString().PadLeft(12, '0'));
      }
      else if (ECRHelper.isASCII(type))
      {
        data = System.Text.Encoding.ASCII.GetBytes((string)value);
      }
      else if (ECRHelper.isBCD(type))
      {
        data = ECRHelper.strToBcd((string)value);
      }
      else if (ECRHelper.isBinary(type))
      {
        data = (byte[])value;
      }
      else
      {
        data = System.Text.Encoding.ASCII.GetBytes((string)value);
      }

      // tagLen counts the length bytes, not the tag. It is one for lengths under 128; otherwise it
      // is a 0x81–0x84 marker plus one to four big-endian length bytes. A 200-byte value gets 0x81
      // 0xC8, so its block is 2 + 2 + 200 = 204 bytes.
      int tagLen = 1;
      long fieldLen = (data == null) ? 0 : data.Length;
      byte[] fieldData = null;
      ECRLogger.logDebug("Tag : " + type.ToString(), "datalen : " + fieldLen.ToString());
      ECRLogger.logDebug("BinData", string.Format("data {0}", type == ECRField.Password ? "****" : ECRHelper.bytesToHex(data)));
      if (fieldLen < 128)
      {
        fieldData = new byte[fieldLen + 2 + tagLen];
        fieldData[2] = (byte)fieldLen;
      }
      else if (fieldLen <= 0xff)
      {
        tagLen = 2;
        fieldData = new byte[fieldLen + 2 + tagLen];
        fieldData[2] = 0x81;
        fieldData[3] = (byte)(fieldLen & 0xff);
      }
      else if (fieldLen <= 0xffff)
      {
        tagLen = 3;
        fieldData = new byte[fieldLen + 2 + tagLen];
        fieldData[2] = 0x82;
        fieldData[3] = (byte)((fieldLen >> 8) & 0xff);
        fieldData[4] = (byte)((fieldLen) & 0xff);
      }
      else if (fieldLen <= 0xffffff)
      {
        tagLen = 4;
        fieldData = new byte[fieldLen + 2 + tagLen];
        fieldData[2] = 0x83;
        fieldData[3] = (byte)((fieldLen >> 16) & 0xff);
        fieldData[4] = (byte)((fieldLen >> 8) & 0xff);
        fieldData[5] = (byte)((fieldLen) & 0xff);
      }
      else
      {
        tagLen = 5;
        fieldData = new byte[fieldLen + 2 + tagLen];
        fieldData[2] = 0x84;
        fieldData[3] = (byte)((fieldLen >> 24) & 0xff);
        fieldData[4] = (byte)((fieldLen >> 16) & 0xff);
        fieldData[5] = (byte)((fieldLen >> 8) & 0xff);
        fieldData[6] = (byte)((fieldLen) & 0xff);
      }

      // The field's enum value becomes a two-byte big-endian tag, the same way ECRMessage reads it
      // back.
      fieldData[0] = (byte)((int)type >> 8);
      fieldData[1] = (byte)((int)type & 0xff);

      if (data != null)
      {
        System.Array.Copy(data, 0, fieldData, 2 + tagLen, fieldLen);
      }

      return fieldData;
    }
  }
}
