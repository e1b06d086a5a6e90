/*
 * Turns a received frame into a message object. It reads the class and function ID from the first
 * two bytes, then walks the remaining tag-length-value records. These use the same tag and length
 * layout that the command encoder writes. Each record with a known tag is converted by decodeField
 * and stored in fields, and a repeated tag keeps its last value. A malformed record stops parsing
 * and keeps the fields read before it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net.Sockets;

namespace ELVERIA
{
    internal class ECRMessage
    {
        public int comType;
        public int comSeqNo;
        public int comClass;
        public int comFunctionID;
        public Dictionary<ECRField, object> fields;

        /// <summary>
        /// Creates a message with only its type set, an empty field map and zeroed header numbers.
        /// </summary>
        public ECRMessage(byte msgType) {
            this.comType = msgType;
            fields = new Dictionary<ECRField, object>();
        }
          
        public ECRMessage(byte msgType, byte msgSeqNo, byte[] dataBytes) {
            string funcName = "ECRMessage()";
            this.comType = msgType;
            this.comSeqNo = msgSeqNo;
            // dataBytes needs at least two bytes, otherwise these reads throw
            // IndexOutOfRangeException.
            this.comClass = dataBytes[0];
            this.comFunctionID = dataBytes[1];
            this.fields = new Dictionary<ECRField, Object>();
            ECRLogger.logDebug(funcName, string.Format("Class {0}, Function {1:x}",dataBytes[0], dataBytes[1]));
            // decode Key Value
            int actTableLen = 0;
            int actValueLen = 0;
            // The offset moves past the header and value sizes worked out in the previous pass.
            for (int offset = 2; offset < dataBytes.Length; offset = offset + actTableLen + actValueLen)
            {
                // A record needs at least two tag bytes and one length byte before anything else
                // can be read.
                if (offset + 3 > dataBytes.Length)
                {
                    ECRLogger.logDebug(funcName, String.Format("parse error, truncated TLV header at offset {0}, length {1}", offset, dataBytes.Length));
                    return;
                }
                int fieldID = (dataBytes[offset + 0] << 8) + dataBytes[offset + 1];
                int fieldLen = dataBytes[offset + 2];

                // A length byte of 0x05 gives a 3-byte header and 5 value bytes; 82 01 2C gives a
                // 5-byte header and 300 value bytes.
                if (fieldLen < 128)
                { actTableLen = 3; actValueLen = fieldLen; }
                else
                {
                    switch (fieldLen)
                    {
                        case 0x81: actTableLen = 4; break;
                        case 0x82: actTableLen = 5; break;
                        case 0x83: actTableLen = 6; break;
                        case 0x84: actTableLen = 7; break;
                        default:
                            ECRLogger.logError(funcName, String.Format("parse error, invalid TLV length tag {0:x}, currLenTag {1}", fieldID, fieldLen)
                            );
                            return;
                    }
                    if (offset + actTableLen > dataBytes.Length)
                    {
                        ECRLogger.logDebug(funcName, String.Format("parse error, truncated TLV header at offset {0}, length {1}", offset, dataBytes.Length));
                        return;
                    }
                    actValueLen = 0;
                    // The bytes after the marker are added up big-endian.
                    for (int i = 3; i < actTableLen; i++)
                    {
                        actValueLen = (actValueLen << 8) + dataBytes[offset + i];
                    }
                }
                // A four-byte length with its top bit set overflows to a negative number, and that
                // case is rejected here together with any length running past the end of the
                // buffer.
                if (actValueLen < 0 || actValueLen > dataBytes.Length - offset - actTableLen)
                {
                    ECRLogger.logDebug(funcName, String.Format("parse error, invalid TLV length {1} {2}, currTag {0:x}",fieldID, actTableLen + actValueLen, dataBytes.Length));
                    return;
                }
                // An unknown tag is skipped, but its length still moves the offset, so parsing
                // continues with the next record.
                if (Enum.IsDefined(typeof(ECRField), fieldID))
                {
                    ECRLogger.logDebug(funcName, String.Format("Tag: {0:x}, offset {1}, currValueLen {2}",fieldID, offset + actTableLen, actValueLen));
                    fields[(ECRField)fieldID] = decodeField((ECRField)fieldID, dataBytes, offset + actTableLen, actValueLen);
                }
                else
                {
                    ECRLogger.logDebug(funcName, String.Format("undefined TLV tag: {0:x}", fieldID));
                }
            }
        }
        /// <summary>
        /// The kind checks run in order: ASCII gives a string, BCD a digit string, currency a
        /// double, and binary the raw bytes. Any other field falls back to spaced hex text.
        /// </summary>
        private Object decodeField(ECRField type, byte[] data, int offset, int len) {
            byte[] fieldData = new byte[len];
            System.Array.Copy(data, offset, fieldData, 0, len);

            if (ECRHelper.isASCII(type)) {
                ECRLogger.logDebug("decodeField", String.Format("type {0}, offset {1}, len {2}", type,offset, 
                    len));
                ECRLogger.logDebug("decodeField", String.Format("BinData {0}", ECRHelper.bytesToHex(fieldData)));
                // Decoding as UTF-8 gives the same text as ASCII for bytes below 0x80.
                String asciiText = System.Text.Encoding.UTF8.GetString(fieldData);
                ECRLogger.logDebug("decodeField", String.Format("asciiText '{0}'", asciiText));
                return asciiText;
            } else if (ECRHelper.isBCD(type)) {
                return ECRHelper.bcdToStr(fieldData);
            } else if (ECRHelper.isCurrency(type)) {
                // 00 00 00 00 12 34 reads as "000000001234", which gives 1234 / 100 = 12.34. An F
                // nibble turns into '*', so double.Parse throws and the exception leaves the
                // constructor.
                return double.Parse(ECRHelper.bcdToStr(fieldData)) / 100.0;
            } else if (ECRHelper.isBinary(type)) {
                ECRLogger.logDebug("decodeField", String.Format("type {0}, offset {1}, len {2}", type, offset,
                    len));
                ECRLogger.logDebug("decodeField", String.Format("BinData {0}", ECRHelper.bytesToHex(fieldData)));
                return fieldData;
            }
            return ECRHelper.bytesToHex(fieldData);
        }

    }
}
