/*
 * Drives a payment terminal over a serial line: each public command builds an ECRCommand of tagged
 * fields, frames it, waits for a one-byte acknowledgment and then for the reply with the same
 * sequence number. A background thread started by Connect and stopped by Disconnect turns incoming
 * bytes into ECRMessage objects and puts them on a queue, which the calling thread polls under a
 * lock. Connect should succeed before any command, because sendMsg writes to the port directly.
 * Commands return the reply's fields keyed by ECRField, or null when sending fails or no reply
 * comes in time.
 */
using System;
using System.IO.Ports;
using System.Threading;
using System.Collections.Generic;

namespace ELVERIA
{
    /// <summary>
    /// Tag values for the fields of a command or reply, and the keys of a reply's fields
    /// dictionary. CardName and IssuerName share one value, as do Debug and DebugInfo, so each pair
    /// is the same key and a dictionary can hold only one entry for it.
    /// </summary>
    public enum ECRField
    {
        AID = 0x9F06,
        AppName = 0x9F12,
        TC = 0x9F26,
        ATC = 0x9F36,
        PAN = 0xDF02, //help: Card number
        TransAmount = 0xDF04, //help: Transaction amount
        CardType = 0xDF05, //help: Card type
        TraceNumber = 0xDF0B, //help: Transaction number
        Time = 0xDF0C, //help: Time
        Date = 0xDF0D, //help: Date
        ExpiryDate = 0xDF0E, //help: Expiry date
        EntryMode = 0xDF16, //help: Entry mode
        RRN = 0xDF25, //help: Reference number
        AuthCode = 0xDF26, //help: Authorization code
        RespCode = 0xDF27, //help: Response code
        HostRespCode = 0xDF28, //help: Host response code
        TerminalID = 0xDF29, //help: Terminal ID
        MerchantID = 0xDF2A, //help: Merchant ID
        MerchantName = 0xDF2B, //help: Merchant name
        AdditionalAmount = 0xDF36, //help: Additional amount
        BatchNo = 0xDF3C, //help: Batch number
        Fee = 0xDF41, //help: Fee
        Invoice = 0xDF71, //help: Invoice
        Account = 0xDF72, //help: Account
        ECRRefNo = 0xDF81, //help: ECR reference number
        CardHolderName = 0xDF82, //help: Cardholder name
        HostIndex = 0xDF83, //help: Host index
        HostName = 0xDF84, //help: Host name
        BatchTotal = 0xDF85, //help: Batch total
        CachBackPurchase = 0xDF86, //help: CashBack purchase amount
        Password = 0xDF88, //help: Password
        CardName = 0xDF89, //help: Card name
        IssuerName = 0xDF89, //help: Issuer name
        Debug = 0xDF90, //help: Debug info
        DebugInfo = 0xDF90, //help: Debug info
        QRCode = 0xDF91, //help: QRCode data
        Mobile = 0xDF92, //help: Mobile number
        EncryptedPan = 0xDF93, //help: EncryptedPan
        LottaryID = 0xDF94, //help: LottaryID
        DDTD = 0xDF95, //help: ddtd string
        ISO8583HostIP = 0xDF96, //help: Host IP
        ISO8583Port = 0xDF97, //help: Host port
        ISO8583MsgLen = 0xDF98, //help: Message length
        ISO8583Msg = 0xDF99, //help: Message
        PPPing = 0xDFA4, //help: PinPad 
        PPBaudRate = 0xDFC1, //help: PinPad baud rate
        PPSerialBits = 0xDFC2, //help: PinPad serial bits
        PPSerialMode = 0xDFC3, //help: PinPad serial mode
        PPUndefined = 0xDFC4, //help: Undefined PinPad
    };

    /// <summary>
    /// Command codes passed to ECRCommand as a byte; each public command picks one, except QRCode
    /// and VATMobile, which pass raw numbers.
    /// </summary>
    enum fnName : byte
    {
        Sale = 0x01,
        Ping = 0x02,
        Cash = 0x03,
        Refund = 0x04,
        CashBack = 0x05,
        Void = 0x06,
        BalanceInquiry = 0x07,
        PinChange = 0x08,
        Logon = 0x09,
        PreAuthorization = 0x0A,
        Completion = 0x0B,
        Payment = 0x0C,
        Deposit = 0x0D,
        IDCard = 0x0E,
        UMoney = 0x0F,
        Settlement = 0x10,
        BatchTotal = 0x21,
        Iso8583 = 0x99,
    };

    /// <summary>
    /// One instance holds one serial port, one reader thread and one receive queue, and each
    /// command blocks the calling thread until its ACK and reply arrive or time out.
    /// </summary>
    public class ECRLib
    {
        /// <summary>
        /// ACK and NACK travel alone on the wire as single bytes, while SOH opens a framed message;
        /// the reader tells them apart by the first byte it sees.
        /// </summary>
        public const byte ACK = 0x06;
        public const byte NACK = 0x15;
        public const byte SOH = 0x01;

        /// <summary>
        /// Both timeouts are in milliseconds and are compared with elapsed milliseconds in the
        /// receive loops; Connect overwrites them from its seconds arguments, e.g. TimeOut 60 gives
        /// 60000.
        /// </summary>
        private long ACK_TIMEOUT = 5 * 1000;    // 5 seconds
        private long MSG_TIMEOUT = 60 * 1000;   // 60 seconds

        private SerialPort port = null;

        /// <summary>
        /// backThreadPortRead checks readThreadContinue at the top of every loop pass, and
        /// Disconnect clears it and then joins the thread.
        /// </summary>
        private Thread readThread = null;
        private bool readThreadContinue = true;

        /// <summary>
        /// The reader thread enqueues and the receive loops on the caller's thread dequeue; every
        /// access is made under lock(rxMsgs).
        /// </summary>
        private Queue<ECRMessage> rxMsgs = null;

        /// <summary>
        /// Sequence number for the next outgoing frame; commands copy it before calling sendMsg,
        /// because sendMsg advances it after writing.
        /// </summary>
        private byte comSeqNo = 0x00;

        /// <summary>
        /// Keeps the number in 0..98: after 98 the increment gives 99, and 99 % 99 wraps it to 0,
        /// so the byte never climbs far enough to overflow.
        /// </summary>
        private void IncSeqNo()
        {
            comSeqNo++;
            comSeqNo = (byte)(comSeqNo % 99);
        }

        /// <summary>
        /// The port is created here but not opened; its settings and Open come in Connect.
        /// </summary>
        public ECRLib()
        {
            port = new SerialPort();
            rxMsgs = new Queue<ECRMessage>();
        }

        /// <summary>
        /// The finalizer stops the reader thread and closes the port when the caller never called
        /// Disconnect.
        /// </summary>
        ~ECRLib()
        {
            Disconnect();
        }

        static void DataReceivedHandler(Object sender, SerialDataReceivedEventArgs e)
        {
            string funcName = "DataReceivedHandler";

            SerialPort port = (SerialPort)sender;
            ECRLogger.logError(funcName, port.ReadExisting());
        }

        /// <summary>
        /// Applies the settings, opens the port and starts the reader thread. It returns false
        /// without throwing on an open port or on the three caught exception kinds; any other
        /// exception from the setters or Open reaches the caller.
        /// </summary>
        public bool Connect(string portName = "COM1", int BaudRate = 19200,
            int Data = 8, Parity ParityNone = Parity.None, int TimeOut = 60, int AckTimeOut = 5)
        {
            string funcName = "Connect";
            // An already open port is refused, so a second Connect keeps the first settings.
            if (port == null || port.IsOpen)
            {
                ECRLogger.logError(funcName, "Serial port already connected");
                return false;
            }

            try {
                // The arguments are in seconds and are stored in milliseconds: TimeOut 60 and
                // AckTimeOut 5 give 60000 and 5000. They are set before Open, so they change even
                // when opening fails.
                MSG_TIMEOUT = (TimeOut * 1000);
                ACK_TIMEOUT = (AckTimeOut * 1000);
                port.BaudRate = BaudRate;
                port.DataBits = Data;
                // Stop bits are fixed at one; only the baud rate, data bits, parity and port name
                // come from the caller.
                port.StopBits = StopBits.One;
                port.Parity = ParityNone;
                port.PortName = portName;
                port.Open();
            }
            catch (UnauthorizedAccessException ex)
            {
                ECRLogger.logError(funcName, ex.Message);
                return false;
            }
            catch (System.IO.IOException ex)
            {
                ECRLogger.logError(funcName, ex.Message);
                return false;
            }
            catch (ArgumentException ex)
            {
                ECRLogger.logError(funcName, ex.Message);
                return false;
            }

            // A thread is made only when none exists; Disconnect sets readThread to null, so
            // reconnecting after Disconnect starts a fresh reader.
            if (readThread == null)
            {
                readThread = new Thread(this.backThreadPortRead);
                // A background reader does not keep the process alive once the caller is done.
                readThread.IsBackground = true;
                // Reset before Start because an earlier Disconnect left it false, and the new loop
                // would otherwise end at once.
                readThreadContinue = true;
                readThread.Start();
            }

            ECRLogger.logInfo(funcName, string.Format("Connected to {0}, B.Rate {1}", portName, BaudRate));

            return true;
            
        }

        /// <summary>
        /// Stops the reader first and then closes the port, so an ACK that the reader is still
        /// sending for the last reply never meets a closed port.
        /// </summary>
        public void Disconnect()
        {
            string funcName = "Disconnect()";
            if (readThread != null)
            {
                readThreadContinue = false;
                // The flag is cleared first so that the reader's loop can exit; Join then blocks
                // until the thread has finished, and readThread is set to null so Connect can
                // start a new one.
                Thread.Sleep(100);
                readThread.Join();
                readThread = null;
            }

            // Pending bytes in both directions are dropped before Close. A null or already closed
            // port is skipped, so Disconnect can run twice, as happens when the finalizer follows
            // an explicit call.
            if (port != null && port.IsOpen)
            {
                port.DiscardInBuffer();
                port.DiscardOutBuffer();
                port.Close();
            }
            ECRLogger.logInfo(funcName, "disconnected.");
        }

        public bool isConnected()
        {
            return port != null && port.IsOpen;
        }

        /// <summary>
        /// Sends a sale with the amount and an optional reference, then waits up to MSG_TIMEOUT for
        /// the reply. If the reply times out, receiveMsg gives null and .fields throws; the catch
        /// then logs the exception and returns null.
        /// </summary>
        public Dictionary<ECRField, Object> Sale(double amount, String ecrRefNo)
        {
            string funcName = "Sale()";
            try
            {
                // Copied before sendMsg, which writes comSeqNo into the frame and then increments
                // it. With comSeqNo 7, for example, the frame carries 7, the field becomes 8, and
                // the reply is matched against 7.
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Sale);

                cmd.addField(ECRField.TransAmount, amount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                // sendMsg returns true only after an ACK. A NACK, or no ACK within ACK_TIMEOUT,
                // ends the call here with null and no wait for a reply.
                if (!sendMsg(cmd.encode()))
                {
                    ECRLogger.logError(funcName, "failed");
                    return null;
                }
                ECRLogger.logDebug(funcName, string.Format("MSG_TIMEOUT = {0}, ACK_TIMEOUT {1}", MSG_TIMEOUT, ACK_TIMEOUT));
                return receiveMsg(seqNo, MSG_TIMEOUT).fields;
            }
            catch(Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Same flow as Sale, under the UMoney code. EntryMode "1" is added only when bCard is
        /// exactly the string "1"; the default "0", null or any other text sends no entry mode.
        /// </summary>
        public Dictionary<ECRField, Object> UMoney(double amount, String ecrRefNo, string bCard = "0")
        {
            string funcName = "UMoney()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.UMoney);

                cmd.addField(ECRField.TransAmount, amount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if(bCard == "1")
                {
                    cmd.addField(ECRField.EntryMode, "1");
                }
                if (!sendMsg(cmd.encode()))
                {
                    ECRLogger.logError(funcName, "failed");
                    return null;
                }
                ECRLogger.logDebug(funcName, string.Format("MSG_TIMEOUT = {0}, ACK_TIMEOUT {1}", MSG_TIMEOUT, ACK_TIMEOUT));
                return receiveMsg(seqNo, MSG_TIMEOUT).fields;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Card type is always sent: "F" when enableFoodCard is true and "N" otherwise. A missing
        /// reply becomes a null result through the catch, as in the other Sale.
        /// </summary>
        public Dictionary<ECRField, Object> Sale(double amount, bool enableFoodCard, String ecrRefNo)
        {
            string funcName = "Sale()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Sale);

                cmd.addField(ECRField.TransAmount, amount);
                if (enableFoodCard)
                {
                    cmd.addField(ECRField.CardType, "F");
                }
                else
                {
                    cmd.addField(ECRField.CardType, "N");
                }

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Deposit sends the amount and an optional reference under its own code; every failure
        /// path, including a reply timeout, returns null.
        /// </summary>
        public Dictionary<ECRField, Object> Deposit(double amount, String ecrRefNo)
        {
            string funcName = "Deposit()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Deposit);

                cmd.addField(ECRField.TransAmount, amount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Carries no amount, only the optional reference, so a null reference sends a command with
        /// no fields at all.
        /// </summary>
        public Dictionary<ECRField, Object> IDCard(String ecrRefNo)
        {
            string funcName = "IDCard()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.IDCard);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Uses the Cash command code; otherwise the flow is the same as Sale.
        /// </summary>
        public Dictionary<ECRField, Object> CashAdv(double amount, string ecrRefNo)
        {
            string funcName = "CashAdv()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Cash);

                cmd.addField(ECRField.TransAmount, amount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        public Dictionary<ECRField, Object> Refund(double amount, String ecrRefNo)
        {
            string funcName = "Refund()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Refund);

                cmd.addField(ECRField.TransAmount, amount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// The total goes in TransAmount and the cash part in AdditionalAmount, so a total of 120
        /// with 20 in cash sends both 120 and 20.
        /// </summary>
        public Dictionary<ECRField, Object> CashBack(double totalAmount, double cashAmount, String ecrRefNo)
        {
            string funcName = "CashBack()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.CashBack);

                cmd.addField(ECRField.TransAmount, totalAmount);
                cmd.addField(ECRField.AdditionalAmount, cashAmount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch(Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// The trace number is always added, while the password and the reference go in only when
        /// they are not null.
        /// </summary>
        public Dictionary<ECRField, Object> Void(String traceNum, String passw, String ecrRefNo)
        {
            string funcName = "Void()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Void);

                cmd.addField(ECRField.TraceNumber, traceNum);
                if (passw != null)
                {
                    cmd.addField(ECRField.Password, passw);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Same send-then-wait flow under the pre-authorization code; the returned fields are the
        /// reply's fields exactly as the message holds them.
        /// </summary>
        public Dictionary<ECRField, Object> PreAuthorization(double transAmount, String ecrRefNo)
        {
            string funcName = "PreAuthorization()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.PreAuthorization);

                cmd.addField(ECRField.TransAmount, transAmount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                } 

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// The host reference is sent under the RRN tag, the same tag a reply uses for its
        /// reference number.
        /// </summary>
        public Dictionary<ECRField, Object> Completion(double transAmount, String hostRefNo, String ecrRefNo)
        {
            string funcName = "Completion()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Completion);

                cmd.addField(ECRField.TransAmount, transAmount);
                if (hostRefNo != null)
                {
                    cmd.addField(ECRField.RRN, hostRefNo);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// The host index is optional, and null sends no HostIndex field. The name written to the
        /// log here is lowercase "settlement()".
        /// </summary>
        public Dictionary<ECRField, Object> Settlement(String hostIndex, String ecrRefNo)
        {
            string funcName = "settlement()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Settlement);

                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Sends a bare command with no fields and no reference number.
        /// </summary>
        public Dictionary<ECRField, Object> BalanceInquiry()
        {
            string funcName = "BalanceInquiry()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.BalanceInquiry);

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }
        
        /// <summary>
        /// Takes the same optional HostIndex and reference as Settlement, but sends them under the
        /// Logon code.
        /// </summary>
        public Dictionary<ECRField, Object> Logon(String hostIndex, String ecrRefNo)
        {
            string funcName = "Logon()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.Logon);

                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        public Dictionary<ECRField, Object> BatchTotal(String hostIndex)
        {
            string funcName = "BatchTotal()";
            try
            {
                byte seqNo = comSeqNo;
                ECRCommand cmd = new ECRCommand((byte)fnName.BatchTotal);
                // A given host index is sent as it is.
                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                // HostIndex "0" and HostName go out only when no hostIndex is given.
                else
                {
                    cmd.addField(ECRField.HostIndex, "0");
                    cmd.addField(ECRField.HostName, "DEMOHOST");
                }

                if (sendMsg(cmd.encode()))
                {
                    return receiveMsg(seqNo, MSG_TIMEOUT).fields;
                }
                ECRLogger.logError(funcName, "failed");
                return null;
            }
            catch (Exception ex)
            {
                ECRLogger.logException(funcName, ex);
                return null;
            }
        }

        /// <summary>
        /// Frames the payload and writes it: SOH, two big-endian length bytes, the sequence number,
        /// the payload, then one trailing byte. A 10-byte payload, for example, gives length 11
        /// (0x00, 0x0B) and a 15-byte frame.
        /// </summary>
        private bool sendMsg(byte[] msg)
        {

            string funcName = "sendMsg()";

            byte[] compositeMsg = new byte[msg.Length + 5];
            // The +1 counts the trailing byte. This matches the reader, which reads length minus
            // one data bytes and then one more byte.
            UInt32 msgLen = (uint)(msg.Length + 1);
            compositeMsg[0] = SOH;
            compositeMsg[1] = (byte)((msgLen >> 8) & 0xFF);
            compositeMsg[2] = (byte)(msgLen & 0xFF);
            compositeMsg[3] = comSeqNo;
            
            for (int i = 0; i < msg.Length; i++)
            {
                compositeMsg[i + 4] = msg[i];
            }

            // The trailing byte is always 0xFF. It sits where backThreadPortRead reads a checksum
            // byte.
            compositeMsg[compositeMsg.Length - 1] = 0xFF;

            ECRLogger.logDebug(funcName, string.Format("seqNo = {0}, com port write = {1} bytes", comSeqNo, compositeMsg.Length));
            // If Write throws, for instance on a closed port, comSeqNo stays unchanged and the
            // exception goes to the command's catch or to its caller.
            port.Write(compositeMsg, 0, compositeMsg.Length);
            // The next frame takes the next number, so a late reply to this one is not matched to it.
            IncSeqNo();

            // The result depends only on the terminal's one-byte answer to this frame, which is
            // awaited for about ACK_TIMEOUT.
            return receiveACK();
        }

        /// <summary>
        /// Takes queued messages in arrival order and returns on the first ACK or NACK, whatever
        /// its sequence number. Any other message is logged and dropped, so a full reply frame that
        /// arrives before the ACK never reaches the later receiveMsg(seqNo, ...).
        /// </summary>
        private bool receiveACK()
        {
            string funcName = "receiveACK()";
            // Elapsed time is in milliseconds, because DateTime ticks are 100 ns and dividing by
            // TicksPerMillisecond (10000) turns 50,000,000 ticks into 5000 ms.
            long elapsedTime = 0;
            long start = DateTime.Now.Ticks;

            while (elapsedTime < ACK_TIMEOUT)
            {
                // Each inner call can itself wait up to ACK_TIMEOUT. When it times out, the
                // elapsed time already exceeds the limit, so the loop ends after that pass.
                ECRMessage msg = receiveMsg(ACK_TIMEOUT);
                if (msg == null)
                {
                    Thread.Sleep(1);
                }
                else if (msg.comType == ACK)
                {
                    ECRLogger.logDebug(funcName, "ACK received");
                    return true;
                }
                else if (msg.comType == NACK)
                {
                    ECRLogger.logError(funcName, "NACK received");
                    return false;
                }
                else
                {
                    ECRLogger.logError(funcName, "skipping msg, ACK or NACK expected, seqNo = " + msg.comSeqNo);
                }
                elapsedTime = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }
            ECRLogger.logInfo(funcName, "ACK timed out");
            return false;
        }

        /// <summary>
        /// Waits for the first queued message whose sequence number equals seqNo and returns it,
        /// whether it is an ACK, a NACK or data. Messages with other numbers are logged and
        /// discarded, which also clears stale replies from earlier commands. Returns null when
        /// nothing matches in time.
        /// </summary>
        private ECRMessage receiveMsg(byte seqNo, long timeout)
        {
            string funcName = "receiveMsg";
            ECRMessage msg = null;
            long elapsedTime = 0;
            long start = DateTime.Now.Ticks;

            while (elapsedTime < timeout)
            {
                // The inner wait uses the full timeout, so a single pass can take up to timeout by
                // itself; the outer clock then ends the loop.
                msg = receiveMsg(timeout);
                if (msg == null)
                {
                    Thread.Sleep(1);
                }
                else if (seqNo != msg.comSeqNo)
                {
                    ECRLogger.logError(funcName, "seqNo mismatch: " + seqNo + " != " + msg.comSeqNo + ", skipping message");
                    // Reset to null so that, if time runs out just after a mismatch, the method
                    // returns null rather than the wrong message.
                    msg = null;
                }
                else if (msg.comType == ACK)
                {
                    ECRLogger.logDebug(funcName, "received ACK");
                    break;
                }
                else if (msg.comType == NACK)
                {
                    ECRLogger.logError(funcName, "received NACK");
                    break;
                }
                else
                {
                    ECRLogger.logDebug(funcName, "received MESSAGE");
                    break;
                }
                elapsedTime = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }
            
            if (msg == null)
            {
                ECRLogger.logError(funcName, "timed out");
            }
            return msg;
        }

        /// <summary>
        /// Polls the queue about once a millisecond and returns the oldest message, or null after
        /// timeout milliseconds. The dequeue runs inside the lock and the sleep outside it, so the
        /// reader thread can enqueue between polls.
        /// </summary>
        private ECRMessage receiveMsg(long timeout)
        {
            string funcName = "receiveMsg";
            ECRMessage msg = null;
            long elapsedTime = 0;
            long start = DateTime.Now.Ticks;

            while (elapsedTime < timeout)
            {
                lock(rxMsgs)
                {
                    if (rxMsgs.Count > 0)
                    {
                        msg = rxMsgs.Dequeue();
                    }
                }
                if (msg == null)
                {
                    Thread.Sleep(1);
                }
                else
                {
                    ECRLogger.logDebug(funcName, "received RESPONSE");
                    break;
                }
                elapsedTime = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }

            if (msg == null)
            {
                ECRLogger.logDebug(funcName, "timed out");
            }
            return msg;
        }

        /// <summary>
        /// Unlike most commands it has no try block, so an exception from encoding or sendMsg
        /// reaches the caller. A reply that times out still gives null through the null-conditional
        /// access.
        /// </summary>
        public Dictionary<ECRField, Object> Payment(double totalAmount, String szInvoice, String szAccount, String ecrRefNo)
        {
            string funcName = "Payment";
            byte seqNo = comSeqNo;
            ECRCommand cmd = new ECRCommand((byte)fnName.Payment);

            cmd.addField(ECRField.TransAmount, totalAmount);
            if (ecrRefNo != null)
            {
                cmd.addField(ECRField.ECRRefNo, ecrRefNo);
            }
            if (szInvoice != null)
            {
                cmd.addField(ECRField.Invoice, szInvoice);
            }
            if (szAccount != null)
            {
                cmd.addField(ECRField.Account, szAccount);
                ECRLogger.logError("szAccount", szAccount);
            }
            if (sendMsg(cmd.encode()))
            {
                // A reply that does not come in time gives null.
                return receiveMsg(seqNo, MSG_TIMEOUT)?.fields;
            }
            ECRLogger.logError(funcName, "failed");
            return null;
        }

        private bool sendPing()
        {
            string funcName = "sendPing()";
            byte seqNo = comSeqNo;
            ECRCommand cmd = new ECRCommand((byte)fnName.Ping);
            cmd.addField(ECRField.PPPing, "0000");

            if (!sendMsg(cmd.encode()))
            {
                ECRLogger.logError(funcName, "failed");
                return false;
            }

            // If no reply arrives in time, the ping fails.
            ECRMessage msg = receiveMsg(seqNo, MSG_TIMEOUT);
            if (msg == null) return false;
            foreach (ECRField key in msg.fields.Keys)
            {
                ECRLogger.logDebug(funcName, key.ToString() + " = " + msg.fields[key].ToString());
            }
            return true;
        }

        private ECRMessage sendPong()
        {
            string funcName = "sendPong()";
            byte seqNo = comSeqNo;
            ECRCommand cmd = new ECRCommand((byte)fnName.Ping);
            cmd.addField(ECRField.PPPing, "0000");

            if (sendMsg(cmd.encode()))
            {
                return receiveMsg(seqNo, MSG_TIMEOUT);
            }
            ECRLogger.logError(funcName, "failed");
            return null;
        }

        private void backThreadSendACK()
        {
            // Runs on the reader thread while command calls write frames from the caller's thread,
            // so both threads write to the same port.
            port.Write(new byte[1] { ACK }, 0, 1);
            ECRLogger.logDebug("backThreadSendACK()", "ACK sent");
        }

        private void backThreadSendNACK()
        {
            port.Write(new byte[1] { NACK }, 0, 1);
            ECRLogger.logDebug("backThreadSendNACK()", "NACK sent");
        }

        /// <summary>
        /// Parses incoming bytes with a small state machine in which -1 marks each part not yet
        /// read: header, length, sequence number, data, then the trailing byte. Only these state
        /// variables carry over between passes, so a frame can be built up over many passes as
        /// bytes arrive.
        /// </summary>
        private void backThreadPortRead()
        {
            string funcName = "backThreadPortRead()";

            ECRLogger.logDebug(funcName, "serial port read thread started");

            int msgHeader = -1;
            int msgWordCount = -1;
            int msgSeqNo = -1;
            int msgChecksum = -1;

            byte[] msgData = null;

            // The flag is checked once per pass, so after Disconnect clears it the thread stops
            // within about one pass plus any sleep.
            while (readThreadContinue)
            {
                if (port == null || port.IsOpen == false)
                {
                    Thread.Sleep(1);
                    continue;
                }
                // This check also guarantees at least one byte for each single-byte read below, so
                // ReadByte for the header, the sequence number and the trailing byte never has to
                // wait.
                if (port.BytesToRead == 0)
                {
                    Thread.Sleep(1);
                    continue;
                }

                if (msgHeader == -1)
                {
                    msgHeader = port.ReadByte();
                    // ACK and NACK are complete one-byte messages and go to the queue at once. The
                    // state returns to -1 so the next byte is read as a new header.
                    if (msgHeader == ACK || msgHeader == NACK)
                    {
                        ECRLogger.logDebug(funcName, msgHeader == ACK ? "ACK received" : "NACK received");
                        lock (rxMsgs)
                        {
                            rxMsgs.Enqueue(new ECRMessage((byte)msgHeader));
                        }
                        msgHeader = -1;
                    }
                    else if (msgHeader == SOH)
                    {
                        ECRLogger.logDebug(funcName, "SOH received");
                    }
                    else
                    {
                        ECRLogger.logError(funcName, "protocol error, invalid header byte: " + msgHeader);
                        // On a byte that is not ACK, NACK or SOH, everything buffered is thrown
                        // away and parsing starts again at the next byte that arrives, instead of
                        // reading the rest of a broken frame.
                        port.DiscardInBuffer();
                        msgHeader = -1;
                    }
                }
                else if (msgWordCount == -1)
                {
                    // Both length bytes must be present before either is read, so the high and low
                    // bytes come from the same frame.
                    if (port.BytesToRead < 2)
                    {
                        Thread.Sleep(1);
                    }
                    else 
                    {
                        // Big-endian: bytes 0x00 and 0x0B give 11. Zero is the only value
                        // rejected, because two bytes cannot form a negative number, and zero
                        // would leave no room for the trailing byte.
                        msgWordCount = (port.ReadByte() << 8) | port.ReadByte();
                        if (msgWordCount < 1)
                        {
                            ECRLogger.logError(funcName, "protocol error, invalid message length: " + msgWordCount);
                            port.DiscardInBuffer();
                            msgHeader = msgWordCount = -1;
                        }
                    }
                }
                else if (msgSeqNo == -1)
                {
                    // Read as an int from 0 to 255 and cast back to byte when the message is
                    // built.
                    msgSeqNo = port.ReadByte();
                    ECRLogger.logDebug(funcName, "seqNo = " + msgSeqNo);
                }
                else if (msgData == null)
                {
                    // Waits until the data and the trailing byte (msgWordCount bytes) are all
                    // buffered; length 11, for example, waits for 11 bytes and reads 10 into
                    // msgData.
                    if (port.BytesToRead < msgWordCount)
                    {
                        Thread.Sleep(1);
                    }
                    else 
                    {
                        // msgData leaves out the trailing byte, which stays in the port buffer
                        // until the next pass reads it.
                        msgData = new byte[msgWordCount - 1];
                        port.Read(msgData, 0, msgData.Length);
                    }
                }
                else 
                {
                    if (msgChecksum == -1)
                    {
                        msgChecksum = port.ReadByte();
                    }
                    // The trailing byte is logged together with the rest of the frame.
                    ECRLogger.logInfo(funcName, string.Format("received msg: msgHeader = {0}, msgWordCount = {1}, msgSeqNo = {2}, msgChecksum = {3}, msgData = {4}",
                        msgHeader, msgWordCount, msgSeqNo, msgChecksum, ECRHelper.bytesToHex(msgData)));

                    lock (rxMsgs)
                    {
                        ECRLogger.logInfo(funcName, "Call Here");
                        // The stored header is always SOH here, because only an SOH byte leads
                        // into the later states.
                        rxMsgs.Enqueue(new ECRMessage((byte)msgHeader, (byte)msgSeqNo, msgData));
                    }
                    // The terminal gets an ACK for each complete frame, sent after the frame is
                    // queued; all state then returns to -1, so the next byte is read as a header.
                    backThreadSendACK();
                    msgHeader = msgWordCount = msgSeqNo = msgChecksum = -1;
                    msgData = null;
                }
            }

            ECRLogger.logDebug(funcName, "Read thread stopped");
        }


        #region MOBILE 
        //QRCODE
        public Dictionary<ECRField, Object> QRCode(String szJSon, string Mobile, String EncryptedPan, string szRRN, String ecrRefNo)
        {
            string funcName = "SendJSon()";
            byte seqNo = comSeqNo;
            // Passes the raw command code 37 instead of a fnName member. Every argument is
            // optional, and a null one leaves its field out.
            ECRCommand cmd = new ECRCommand(37);
            if (szJSon != null)
            {
                cmd.addField(ECRField.QRCode, szJSon);
                // Only the length of the JSON text is logged, through logError, not the text
                // itself.
                ECRLogger.logError("szJSon : ", szJSon.Length.ToString());
            }
            if (Mobile != null)
            {
                cmd.addField(ECRField.Mobile, Mobile);
            }
            if (EncryptedPan != null)
            {
                cmd.addField(ECRField.EncryptedPan, EncryptedPan);
            }
            if (szRRN != null)
            {
                cmd.addField(ECRField.RRN, szRRN);
            }
            if (ecrRefNo != null)
            {
                cmd.addField(ECRField.ECRRefNo, ecrRefNo);
            }

            // Like Payment, this method has no try block, so an exception from sending reaches the
            // caller, while a timed-out reply gives null.
            if (sendMsg(cmd.encode()))
            {
                // A reply that does not come in time gives null.
                return receiveMsg(seqNo, MSG_TIMEOUT)?.fields;
            }
            ECRLogger.logError(funcName, "failed");
            return null;

        
        }
        
        /// <summary>
        /// Builds the same optional fields as QRCode but sends them under the raw command code 38,
        /// with the same null and exception behaviour.
        /// </summary>
        public Dictionary<ECRField, Object> VATMobile(String szJSon, string Mobile, String EncryptedPan, string szRRN, String ecrRefNo)
        {
            string funcName = "VATMobile()";
            byte seqNo = comSeqNo;
            ECRCommand cmd = new ECRCommand(38);
            if (szJSon != null)
            {
                cmd.addField(ECRField.QRCode, szJSon);
                // As in QRCode, only the JSON length is logged, not its content.
                ECRLogger.logError("szJSon : ", szJSon.Length.ToString());
            }
            if (Mobile != null)
            {
                cmd.addField(ECRField.Mobile, Mobile);
            }
            if (EncryptedPan != null)
            {
                cmd.addField(ECRField.EncryptedPan, EncryptedPan);
            }
            if (szRRN != null)
            {
                cmd.addField(ECRField.RRN, szRRN);
            }
            if (ecrRefNo != null)
            {
                cmd.addField(ECRField.ECRRefNo, ecrRefNo);
            }

            if (sendMsg(cmd.encode()))
            {
                // A reply that does not come in time gives null.
                return receiveMsg(seqNo, MSG_TIMEOUT)?.fields;
            }
            ECRLogger.logError(funcName, "failed");
            return null;


        }
        #endregion

    };
}
