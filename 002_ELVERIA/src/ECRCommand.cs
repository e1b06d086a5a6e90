/*
 * Builds an outgoing command as one byte array: a class byte, the command byte, then one
 * tag-length-value record per added field. Values are kept in a dictionary and their order in a
 * separate list. encode walks that list and calls encodeField on each entry. encodeField turns the
 * value into bytes according to the field's kind and puts a two-byte tag and a variable-size
 * length in front of it.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Text;
using System.Net.Sockets;

namespace ELVERIA
{
    internal class ECRCommand
    {
        public const byte ClassType = 1;
        private byte CommandType;
        /// <summary>
        /// Holds the latest value for each field; fieldOrder below decides the output order.
        /// </summary>
        private Dictionary<ECRField, object> fields;
        List<ECRField> fieldOrder;
        public ECRCommand(byte cmdType) {
            this.CommandType = cmdType;
            this.fields = new Dictionary<ECRField, object>();
            fieldOrder = new List<ECRField>();
        }
        /// <summary>
        /// Adding the same field twice puts it in fieldOrder twice but keeps only the last value,
        /// so encode writes that tag twice with the same latest value.
        /// </summary>
        public void addField(ECRField type, object value) {
            fieldOrder.Add(type);
            fields[type] = value;   
        }
        public byte[] encode() {
            // Encode
            int totalBytesLen = 0;
            ArrayList encodedFields = new ArrayList();
            foreach (ECRField fieldType in fieldOrder)
            {
                ECRLogger.logDebug("Encode",fieldType.ToString());
                // Each value is cast inside encodeField to the type its field kind expects
                // (string, double or byte[]), so a value of the wrong type throws an
                // InvalidCastException here.
                byte[] data = encodeField(fieldType, fields[fieldType]);
                ECRLogger.logDebug("Encode", String.Format("values {0}", ECRHelper.bytesToHex(data)));
                totalBytesLen += data.Length;
                encodedFields.Add(data);
            }
            // The two extra bytes hold the class byte and the command type, and the encoded fields
            // follow from offset 2.
            byte[] bytes = new byte[totalBytesLen + 2];
            bytes[0] = ECRCommand.ClassType;
            bytes[1] = CommandType;
            int offset = 2;
            foreach (byte[] encodedField in encodedFields) {
                System.Array.Copy(encodedField, 0, bytes, offset, encodedField.Length);
                offset += encodedField.Length;
            }
            return bytes;
        }

        /// <summary>
        /// Serializes obj with BinaryFormatter into an in-memory stream and returns that stream's
        /// bytes.
        /// </summary>
        public static Byte[] ObjectToByteArray(Object obj)
        {
            using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
            {
                System.Runtime.Serialization.Formatters.Binary.BinaryFormatter bf = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
                bf.Serialize(ms, obj);
                return ms.ToArray();
            }
        }

        private byte[] encodeField(ECRField type, Object value) {
            byte[] data;
            // These field-specific checks come before the generic kind tests, so their fixed
            // widths win even though RRN, Invoice and ECRRefNo are also in the ASCII set and
            // TraceNumber and Password are also in the BCD set.
            if (type == ECRField.TraceNumber) {
                // Pads on the left to six digits and then keeps the first six characters, so "42"
                // becomes "000042" (BCD 00 00 42) and "1234567" becomes "123456".
                data = ECRHelper.strToBcd(((String)value).PadLeft(6, '0').Substring(0, 6));
            } else if (type == ECRField.RRN) {
                data = Encoding.ASCII.GetBytes(((String)value).PadLeft(12, '0'));
            } else if (type == ECRField.Invoice) {
                data = Encoding.ASCII.GetBytes(((String)value).PadLeft(15, '0'));
            } else if (type == ECRField.ECRRefNo) {
                data = Encoding.ASCII.GetBytes(((String)value).PadLeft(16, '0'));
            } else if (type == ECRField.HostIndex) {
                // The string is read as hexadecimal, so "0A" becomes the single byte 0x0A; a value
                // above FF overflows and throws.
                data = new byte[] { Convert.ToByte((String)value, 16) };
            } else if (type == ECRField.Password) {
                data = ECRHelper.strToBcd(((String)value).PadLeft(16, '0'));
            } else if (ECRHelper.isCurrency(type)) {
                // The value must be a boxed double. Example: 12.34 becomes 1234, which is padded
                // to "000000001234" and packed into the six BCD bytes 00 00 00 00 12 34.
                data = ECRHelper.strToBcd(((long)Math.Round((double)value * 100.0)).ToString().PadLeft(12, '0'));
                // Encode amount field with 2 decimal places.
            } else if(ECRHelper.isASCII(type)) {
                data = Encoding.ASCII.GetBytes((String)value);
            } else if (ECRHelper.isBCD(type)) {
                data = ECRHelper.strToBcd((string)value);
            } else if (ECRHelper.isBinary(type)) {
                data = (byte[])value;
            } else {
                // Default to convert as ASCII string.
                data = Encoding.ASCII.GetBytes((String)value);
            }
            byte lenLen = 1;
            // A null value, which can only come from the binary branch, gives a zero length and no
            // value bytes.
            long dataLen = data == null ? 0 : data.Length;

            ECRLogger.logDebug("Tag : "+ type.ToString(), "datalen : " + dataLen.ToString());
            ECRLogger.logDebug("BinData", String.Format("data {0}", ECRHelper.bytesToHex(data)));
            byte[] bytes;
            // Short lengths take a single byte. Longer ones take a marker 0x8n followed by n
            // big-endian length bytes: 200 becomes 81 C8 and 300 becomes 82 01 2C.
            if (dataLen < 128) {
                bytes = new byte[dataLen + 2 + lenLen];
                bytes[2] = (byte)dataLen;
            } else if (dataLen <= 255) {
                lenLen = 2;
                bytes = new byte[dataLen + 2 + lenLen];
                bytes[2] = 0x81;
                bytes[3] = (byte)(dataLen & 0xFF);
            } else if (dataLen <= 65535) {
                lenLen = 3;
                bytes = new byte[dataLen + 2 + lenLen];
                bytes[2] = 0x82;
                bytes[3] = (byte)((dataLen >> 8) & 0xFF);
                bytes[4] = (byte)(dataLen & 0xFF);
            }else if (dataLen <= 16777215) {
                lenLen = 4;
                bytes = new byte[dataLen + 2 + lenLen];
                bytes[2] = 0x83;
                bytes[3] = (byte)((dataLen >> 16) & 0xFF);
                bytes[4] = (byte)((dataLen >> 8) & 0xFF);
                bytes[5] = (byte)(dataLen & 0xFF);
            }else {
                lenLen = 5;
                bytes = new byte[dataLen + 2 + lenLen];
                bytes[2] = 0x84;
                bytes[3] = (byte)((dataLen >> 24) & 0xFF);
                bytes[4] = (byte)((dataLen >> 16) & 0xFF);
                bytes[5] = (byte)((dataLen >> 8) & 0xFF);
                bytes[6] = (byte)(dataLen & 0xFF);
            }
            // TLV - Encode
            bytes[0] = (byte)((int)type >> 8);
            // The high byte was written just before, so the enum's numeric value forms a
            // big-endian two-byte tag ahead of the length bytes.
            bytes[1] = (byte)((int)type & 0xFF);
            if (data != null) {
                // The value bytes start right after the tag and the length bytes, which is why the
                // offset is 2 + lenLen.
                System.Array.Copy(data, 0, bytes, 2 + lenLen, dataLen);
            }
            return bytes;
        }
    }
}
