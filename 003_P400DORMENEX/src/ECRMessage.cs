/*
 * Holds a message received from the terminal and decodes its payload. The three-argument
 * constructor reads class and function from the first two bytes, then walks tag-length-value
 * fields from offset 2. Each field is a two-byte big-endian tag, then a length given either as one
 * byte under 0x80 or as a marker 0x81 to 0x84 followed by that many big-endian length bytes, then
 * the value. decodeField turns defined tags into strings, doubles or byte arrays stored in fields,
 * and unknown tags are skipped. A malformed header or length stops parsing, keeping the fields
 * already read.
 */
using System;
using System.Collections.Generic;

namespace P400DORMENEX
{
  public class ECRMessage
  {
    public int comType;
    public int comSeqNo;
    public int comClass;
    public int comFunctionID;
    public Dictionary<ECRField, object> fields;

    /// <summary>
    /// Starts an empty message with only the type set; seqNo, class and function stay 0.
    /// </summary>
    public ECRMessage(byte msgType)
    {
      comType = msgType;
      fields = new Dictionary<ECRField, object>();
    }

    public ECRMessage(byte msgType, byte msgSeqNo, byte[] dataBytes)
    {
      string tag = "ECRMessage()";
      comType = msgType;
      comSeqNo = msgSeqNo;
      comClass = dataBytes[0];
      comFunctionID = dataBytes[1];
      fields = new Dictionary<ECRField, object>();
      ECRLogger.logDebug(tag, string.Format("Class {0}, Function {1:x}", dataBytes[0], dataBytes[1]));
      int offset = 2;
      while (offset < dataBytes.Length)
      {
        // Fewer than three bytes left cannot hold a tag and its first length byte.
        if (dataBytes.Length - offset < 3)
        {
          ECRLogger.logError(tag, string.Format("parse error, truncated TLV header at offset {0}, length {1}", offset, dataBytes.Length));
          return;
        }
        int fieldType = (dataBytes[offset] << 8) | dataBytes[offset + 1];
        int currLenTag = dataBytes[offset + 2];
        // For a long-form length, checks that the length bytes themselves are present before
        // reading them; 0x82, for example, needs five bytes from offset.
        if (currLenTag >= 0x81 && currLenTag <= 0x84 && dataBytes.Length - offset < 3 + (currLenTag - 0x80))
        {
          ECRLogger.logError(tag, string.Format("parse error, truncated TLV length tag {0:x}, currLenTag {1}", fieldType, currLenTag));
          return;
        }
        int lenTagLen;
        int fieldLen;
        if (currLenTag < 0x80)
        {
          lenTagLen = 3;
          fieldLen = currLenTag;
        }
        else if (currLenTag == 0x81)
        {
          lenTagLen = 4;
          fieldLen = dataBytes[offset + 3];
        }
        else if (currLenTag == 0x82)
        {
          lenTagLen = 5;
          fieldLen = dataBytes[offset + 3] << 8 | dataBytes[offset + 4];
        }
        else if (currLenTag == 0x83)
        {
          lenTagLen = 6;
          fieldLen = dataBytes[offset + 3] << 16 | dataBytes[offset + 4] << 8 | dataBytes[offset + 5];
        }
        else if (currLenTag == 0x84)
        {
          lenTagLen = 7;
          fieldLen = dataBytes[offset + 3] << 24 | dataBytes[offset + 4] << 16 | dataBytes[offset + 5] << 8 | dataBytes[offset + 6];
        }
        else
        {
          ECRLogger.logError(tag, string.Format("parse error, invalid TLV length tag {0:x}, currLenTag {1}", fieldType, currLenTag));
          return;
        }

        // A 0x84 length whose top byte is 0x80 or more shifts into a negative int, which is caught
        // here along with lengths that run past the end.
        if (fieldLen < 0 || fieldLen > dataBytes.Length - offset - lenTagLen)
        {
          ECRLogger.logDebug(tag, string.Format("parse error, invalid TLV length {1} {2}, currTag {0:x}", fieldType, lenTagLen + fieldLen, dataBytes.Length));
          return;
        }
        if (Enum.IsDefined(typeof(ECRField), fieldType))
        {
          ECRLogger.logDebug(tag, string.Format("Tag: {0:x}, offset {1}, currValueLen {2}", fieldType, offset + lenTagLen, fieldLen));
          // Dictionary.Add throws if the same defined tag appears twice in one message.
          fields.Add((ECRField)fieldType, decodeField((ECRField)fieldType, dataBytes, offset + lenTagLen, fieldLen));
        }
        else
        {
          ECRLogger.logDebug(tag, string.Format("undefined TLV tag: {0:x}", fieldType));
        }
        // Unknown tags advance by the same step, so later fields still parse.
        offset = offset + lenTagLen + fieldLen;
      }
    }

    /// <summary>
    /// Copies the value out, then decodes by kind in this order: ASCII as UTF-8 text, BCD to a
    /// digit string, currency as BCD digits divided by 100 ("000000001234" gives 12.34), binary as
    /// the copied bytes; anything else becomes a spaced hex string.
    /// </summary>
    private object decodeField(ECRField type, byte[] data, int offset, int len)
    {
      byte[] newData = new byte[len];
      System.Array.Copy(data, offset, newData, 0, len);
      if (ECRHelper.isASCII(type))
      {
        ECRLogger.logDebug("decodeField", string.Format("type {0}, offset {1}, len {2}", type, offset, len));
        ECRLogger.logDebug("decodeField", string.Format("BinData {0}", ECRHelper.bytesToHex(newData)));
        string resultString = System.Text.Encoding.UTF8.GetString(newData);
        ECRLogger.logDebug("decodeField", string.Format("asciiText '{0}'", resultString));
        return resultString;
      }
      else if (ECRHelper.isBCD(type))
      {
        return ECRHelper.bcdToStr(newData);
      }
      else if (ECRHelper.isCurrency(type))
      {
        return (double.Parse(ECRHelper.bcdToStr(newData)) / 100);
      }
      else if (ECRHelper.isBinary(type))
      {
        ECRLogger.logDebug("decodeField", string.Format("type {0}, offset {1}, len {2}", type, offset, len));
        ECRLogger.logDebug("decodeField", string.Format("BinData {0}", ECRHelper.bytesToHex(newData)));
        return newData;
      }
      return ECRHelper.bytesToHex(newData);
    }

  }
}
