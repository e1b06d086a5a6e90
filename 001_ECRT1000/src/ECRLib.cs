using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading;

namespace ECRT1000
{
    /// <summary>
    /// Command codes for the terminal. The byte type keeps each value within one byte. QRCode and
    /// VATMobile cast 0x25 and 0x26 to this type even though those codes have no name here.
    /// </summary>
    internal enum fnName : byte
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
        Settlement = 0x10,
        BatchTotal = 0x21,
        Iso8583 = 0x99
    }

    /// <summary>
    /// Tags of the fields exchanged with the terminal. The values are two bytes wide, apart from
    /// the 0x9F.. entries. Entries that carry a format in a trailing comment expect strings in
    /// exactly that layout.
    /// </summary>
    public enum ECRField
    {
        PAN = 0xDF02,
        TransAmount = 0xDF04,
        CardType = 0xDF05,
        TraceNumber = 0xDF0B,
        Time = 0xDF0C,             // Format "hhmmss"
        Date = 0xDF0D,             // Format "ddMMyyyy"
        ExpiryDate = 0xDF0E,       // Format "ddMMyyyy"
        EntryMode = 0xDF16,
        RRN = 0xDF25,
        AuthCode = 0xDF26,
        RespCode = 0xDF27,
        HostRespCode = 0xDF28,
        TerminalID = 0xDF29,
        MerchantID = 0xDF2A,
        MerchantName = 0xDF2B,
        AdditionalAmount = 0xDF36,
        BatchNo = 0xDF3C,
        Fee = 0xDF41,
        ECRRefNo = 0xDF81,
        CardHolderName = 0xDF82,
        HostIndex = 0xDF83,
        HostName = 0xDF84,
        BatchTotal = 0xDF85,
        AID = 0x9F06,
        AppName = 0x9F12,
        TC = 0x9F26,
        ATC = 0x9F36,
        CachBackPurchase = 0xDF86,
        Password = 0xDF88,
        PPPing = 0xDFA4,
        PPBaudRate = 0xDFC1,
        PPSerialBits = 0xDFC2,
        PPSerialMode = 0xDFC3,
        PPUndefined = 0xDFC4,
        Invoice = 0xDF71,
        Account = 0xDF72,
        IssuerName = 0xDF89,
        Debug = 0xDF90,
        QRCode = 0xDF91,          //QR Code JSON string
        Mobile = 0xDF92,          // customer mobile no.
        EncryptedPan = 0xDF93,    //encrypted pan
        LottaryID = 0xDF94,
        DDTD = 0xDF95,
        /// <summary>
        /// CardName and DebugInfo share their values with IssuerName and Debug. They are the same
        /// keys in a dictionary, and ToString on either value may print either name.
        /// </summary>
        CardName = IssuerName,
        DebugInfo = Debug,
        ISO8583HostIP = 0xDF96,
        ISO8583Port = 0xDF97,
        ISO8583MsgLen = 0xDF98,
        ISO8583Msg = 0xDF99,
    }

    /// <summary>
    /// Drives one terminal over one serial port. A background thread turns the incoming bytes into
    /// ECRMessage objects in rxMsgs, and the public calls send a frame, wait for an ACK and then
    /// wait for the reply that carries the same sequence number.
    /// </summary>
    public class ECRLib
    {
        #region properties
        public const byte ACK = 0x06;
        public const byte NACK = 0x15;
        public const byte SOH = 0x01;
        /// <summary>
        /// Both timeouts are kept in milliseconds. Connect overwrites them from its arguments,
        /// which are given in seconds.
        /// </summary>
        private long ACK_TIMEOUT = 5 * 1000;       // Default ACK TIMEOUT of 5 seconds in msec
        private long MSG_TIMEOUT = 60 * 1000;      // Default serial port MSG TIMEOUT of 1 min in msec

        private System.IO.Ports.SerialPort port = null;

        private Thread readThread = null;
        /// <summary>
        /// Shared by the read thread, which enqueues, and the caller's thread, which dequeues.
        /// Every access takes a lock on this queue.
        /// </summary>
        private Queue<ECRMessage> rxMsgs = null;
        private bool readThreadContinue = true;

        /// <summary>
        /// Written into byte 3 of every outgoing frame. Replies are matched against this value.
        /// </summary>
        private byte comSeqNo = 0x00;

        /// <summary>
        /// Increment comSeqNO by 1, reset if max 99 is reached
        /// </summary>
        private void IncSeqNo()
        {
            // The byte is incremented first and then reduced, so the value stays in 0..98. For
            // example, 98 becomes 99 and then 0.
            comSeqNo++;
            comSeqNo %= 99;
        }
        #endregion

        public ECRLib()
        {
            port = new System.IO.Ports.SerialPort();
            rxMsgs = new Queue<ECRMessage>();
        }

        /// <summary>
        /// Closes the port and stops the read thread when the object is collected. Otherwise the
        /// thread could keep polling.
        /// </summary>
        ~ECRLib()
        {
            Disconnect();
        }

        /// <summary>
        /// Handles data received event on serial port. This method is called automatically if it is assigned to the port DataReceivedHandler event.
        /// If port.ReadExisting() gets called from another method, this handler will not be called.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private static void DataReceivedHandler(object sender, SerialDataReceivedEventArgs e)
        {
            // Reads whatever is buffered and only logs it. Bytes taken here never reach rxMsgs.
            SerialPort sp = (SerialPort)sender;
            string indata = sp.ReadExisting();
            ECRLogger.logError("DataReceivedHandler", indata);
        }

        /// <summary>
        /// Establish connection to the ECR device on the specified port. Default port is COM1. All other parameters are set to default
        /// </summary>
        /// <returns>true if success</returns>
        public bool Connect(string portName = "COM1", int BaudRate = 19200, int Data = 8,
                            Parity ParityNone = Parity.None, int TimeOut = 60, int AckTimeOut = 5)
        {
            // Returns false without changing any settings if the port is already open, so a second
            // Connect cannot reconfigure a live port.
            string fnName = "Connect";
            if (this.port == null || port.IsOpen)
            {
                ECRLogger.logError(fnName, "Serial port already connected");
                return false;
            }

            try
            {
                // Seconds are converted to milliseconds. For example, TimeOut 60 gives 60000 and
                // AckTimeOut 5 gives 5000.
                this.MSG_TIMEOUT = TimeOut * 1000;
                this.ACK_TIMEOUT = AckTimeOut * 1000;
                port.BaudRate = BaudRate;
                port.DataBits = Data;
                // Stop bits are always One. Only baud rate, data bits, parity and the port name
                // come from the caller.
                port.StopBits = StopBits.One;
                port.Parity = ParityNone;
                port.PortName = portName;
                port.Open();
            }
            catch (System.UnauthorizedAccessException e)
            {
                ECRLogger.logError(fnName, e.Message);
                return false;
            }
            catch (System.IO.IOException e)
            {
                ECRLogger.logError(fnName, e.Message);
                return false;
            }
            catch (System.ArgumentException e)
            {
                ECRLogger.logError(fnName, e.Message);
                return false;
            }


            // The reader thread is started only once. A later Connect after Disconnect creates a
            // new one because Disconnect sets readThread back to null.
            if (this.readThread == null)
            {
                this.readThread = new Thread(backThreadPortRead);
                this.readThread.IsBackground = true;
                this.readThreadContinue = true;
                readThread.Start();
            }

            ECRLogger.logInfo(fnName, String.Format("Connected to {0}, B.Rate {1}", portName, BaudRate));
            return true;
        }

        /// <summary>
        /// Disconnects from serial port if connected
        /// </summary>
        public void Disconnect()
        {
            string fnName = "Disconnect()";

            if (this.readThread != null)
            {
                // The reader stops before the port closes, so an ACK that it is still sending
                // for the last reply never meets a closed port.
                this.readThreadContinue = false;
                Thread.Sleep(100); //Give time for current read to complete
                readThread.Join();
                readThread = null;
            }
            if (this.port != null)
            {
                if (port.IsOpen)
                {
                    // Pending bytes in both directions are dropped before Close, so a
                    // half-received frame is lost rather than parsed later.
                    port.DiscardInBuffer();
                    port.DiscardOutBuffer();
                    port.Close();
                }
            }
            ECRLogger.logInfo(fnName, "disconnected.");
        }

        /// <summary>
        /// checks if the pos is connected
        /// </summary>
        /// <returns></returns>
        public bool isConnected()
        {
            return (this.port != null && this.port.IsOpen);
        }

        /// <summary>
        /// Perform a sale transaction for specified amount
        /// </summary>
        /// <param name="amount">Amount to charge for the transaction</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Sale(double amount, string ecrRefNo)
        {
            string fnName = "Sale()";

            try
            {
                // The sequence number is captured before sending. sendMsg writes this same value
                // into the frame, and receiveMsg accepts only a reply carrying it.
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Sale);
                cmd.addField(ECRField.TransAmount, amount);

                // A null reference number is left out of the command entirely rather than sent
                // empty. The other commands treat their optional strings the same way.
                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRLogger.logDebug(fnName, string.Format("MSG_TIMEOUT = {0}, ACK_TIMEOUT {1}", this.MSG_TIMEOUT, this.ACK_TIMEOUT));
                // Blocks for up to MSG_TIMEOUT milliseconds, 60000 by default, while the terminal
                // handles the card and the host.
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }

        }
      
        /// <summary>
        /// Perform a sale transaction for specified amount
        /// </summary>
        /// <param name="amount">Amount to charge for the transaction</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <param name="enableFoodCard">set to true to pay charge to a food card</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Sale(double amount, bool enableFoodCard, string ecrRefNo)
        {
            string fnName = "Sale()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Sale);
                cmd.addField(ECRField.TransAmount, amount);
                // The CardType field always goes out: "F" when enableFoodCard is true, otherwise
                // "N".
                if (enableFoodCard)
                {
                    cmd.addField(ECRField.CardType, "F");
                }
                else
                {
                    cmd.addField(ECRField.CardType, "N");
                }

                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }

        }
        /// <summary>
        /// Performs a deposit transcation for specified amount
        /// </summary>
        /// <param name="amount"></param>
        /// <param name="ecrRefNo"></param>
        /// <returns></returns>
        public Dictionary<ECRField, Object> Deposit(double amount, string ecrRefNo)
        {
            string fnName = "Deposit()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Deposit);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }
        /// <summary>
        /// Performs an idcard transaction
        /// </summary>
        /// <param name="ecrRefNo"></param>
        /// <returns></returns>
        public Dictionary<ECRField, Object> IDCard(string ecrRefNo)
        {
            string fnName = "IDCard()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.IDCard);

                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// Perform cash advance from amount specified
        /// </summary>
        /// <param name="amount">Amount to advance</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> CashAdv(double amount, string ecrRefNo)
        {
            string fnName = "CashAdv()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Cash);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }

        }

        /// <summary>
        /// Returns a previous charge
        /// </summary>
        /// <param name="amount">amount to return / refund</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Refund(double amount, string ecrRefNo)
        {
            string fnName = "Refund()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Refund);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }

        }

        /// <summary>
        /// Perform a sale transaction with an additional amount for cash back
        /// </summary>
        /// <param name="totalAmount">Total amount including cash back</param>
        /// <param name="cashAmount">Amount to cash out</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> CashBack(double totalAmount, double cashAmount, string ecrRefNo)
        {
            string fnName = "CashBack()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.CashBack);
                // TransAmount carries the total including the cash part, and AdditionalAmount
                // carries the cash part alone.
                cmd.addField(ECRField.TransAmount, totalAmount);
                cmd.addField(ECRField.AdditionalAmount, cashAmount);

                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }

        }

        /// <summary>
        /// Voids a previous transaction
        /// </summary>
        /// <param name="traceNum">original transaction trace number</param>
        /// <param name="passw">original transaction password</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Void(string traceNum, string passw, string ecrRefNo)
        {
            string fnName = "Void()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Void);
                // The trace number is always added, even when it is null. Only the password and
                // the reference number are optional.
                cmd.addField(ECRField.TraceNumber, traceNum);

                if (passw != null) cmd.addField(ECRField.Password, passw);
                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// Performs a pre-authorization transaction for specified amount
        /// </summary>
        /// <param name="transAmount">Amount to authorize</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> PreAuthorization(double transAmount, string ecrRefNo)
        {
            string fnName = "PreAuthorization()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.PreAuthorization);
                cmd.addField(ECRField.TransAmount, transAmount);
                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// completes a pre-authorized transaction
        /// </summary>
        /// <param name="transAmount">amount to charge</param>
        /// <param name="hostRefNo">reference number from the original pre-authorization transaction</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Completion(double transAmount, string hostRefNo, string ecrRefNo)
        {
            string fnName = "Completion()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Completion);
                cmd.addField(ECRField.TransAmount, transAmount);
                // The original pre-authorisation's host reference goes out in the RRN field.
                if (hostRefNo != null) cmd.addField(ECRField.RRN, hostRefNo);
                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// performs settlement for all transactions registered under the specified host index.
        /// </summary>
        /// <param name="hostIndex">host index for the transactions to settle</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Settlement(string hostIndex, string ecrRefNo)
        {
            string fnName = "settlement()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Settlement);
                if (hostIndex != null) cmd.addField(ECRField.HostIndex, hostIndex);
                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }

                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// Performs a balance inquiry transaction
        /// </summary>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> BalanceInquiry()
        {
            string fnName = "BalanceInquiry()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.BalanceInquiry);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }

                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// Performs TMS logon for the specified host index
        /// </summary>
        /// <param name="hostIndex">host index for the operation</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Logon(string hostIndex, string ecrRefNo)
        {
            string fnName = "Logon()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Logon);
                if (hostIndex != null) cmd.addField(ECRField.HostIndex, hostIndex);
                if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// Gets the batch total
        /// </summary>
        /// <param name="hostIndex">host index to get batch total</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> BatchTotal(string hostIndex)
        {
            string fnName = "BatchTotal()";

            try
            {
                byte msgSeqNo = this.comSeqNo;
                ECRCommand cmd = new ECRCommand(ECRT1000.fnName.BatchTotal);
                if (hostIndex != null) cmd.addField(ECRField.HostIndex, hostIndex);
                // HostIndex "0" and HostName "DEMOHOST" go out only when the caller names no host.
                else
                {
                    cmd.addField(ECRField.HostIndex, "0");
                    cmd.addField(ECRField.HostName, "DEMOHOST");
                }
                byte[] msg = cmd.encode();
                if (!sendMsg(msg))
                {
                    ECRLogger.logError(fnName, "failed");
                    return null;
                }
                ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

                return response.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(fnName, e);
                return null;
            }
        }

        /// <summary>
        /// sends a message over the port. Takes care of the required headers informations
        /// </summary>
        /// <param name="msg">message to send</param>
        private bool sendMsg(byte[] msg)
        {
            string fnName = "sendMsg()";
            // Frame layout: SOH, a two-byte big-endian length, the sequence number, the payload
            // and one trailing byte. That is 5 bytes more than the payload, so a 10-byte payload
            // gives a 15-byte frame.
            byte[] buffer = new byte[msg.Length + 5];   //SOH (1b) + Length (2b) + SeqNo (1b) + data (var len)+ ChkSum (1b)
            // The length counts the sequence byte plus the payload, but not SOH, the length bytes
            // or the trailing byte. For example, a 10-byte payload gives 11, sent as 0x00 0x0B.
            uint len = (uint)msg.Length + 1;        // + 1 for seqNo
            buffer[0] = SOH;
            buffer[1] = (byte)(len >> 8);
            buffer[2] = (byte)(len & 0xFF);
            buffer[3] = this.comSeqNo;
            Array.Copy(msg, 0, buffer, 4, msg.Length);
            // The trailing byte is always written as 0xFF.
            buffer[buffer.Length - 1] = 0xFF;

            ECRLogger.logDebug(fnName, String.Format("seqNo = {0}, com port write = {1}", this.comSeqNo,
                                                ECRHelper.bytesToHex(buffer)));
            port.Write(buffer, 0, buffer.Length);
            // The next frame takes the next sequence number, so a late reply to this one is not
            // matched to it.
            IncSeqNo();

            // A send counts as successful only after the terminal answers with ACK. A NACK or
            // ACK_TIMEOUT of silence returns false, and the caller then gives up without waiting
            // for a reply.
            return this.receiveACK();
        }

        /// <summary>
        /// Waits for ACK or NACK back from ECR for the time defined in ACK_TIMEOUT.
        /// </summary>
        /// <returns></returns>
        private bool receiveACK()
        {
            // Any queued message that is neither ACK nor NACK is dequeued and thrown away here, so
            // a reply arriving before the ACK is lost.
            string fnName = "receiveACK()";
            long elapsedTime = 0;
            long start = DateTime.Now.Ticks;

            while (elapsedTime < this.ACK_TIMEOUT)
            {
                // Each inner wait may itself last up to ACK_TIMEOUT. The elapsed time is only
                // checked after it returns.
                ECRMessage ack = this.receiveMsg(this.ACK_TIMEOUT);
                if (ack == null)
                {
                    Thread.Sleep(1);
                }
                else if (ack.comType == ACK)
                {
                    ECRLogger.logDebug(fnName, "ACK received");
                    return true;
                }
                else if (ack.comType == NACK)
                {
                    ECRLogger.logError(fnName, "NACK received");
                    return false;
                }
                else
                {
                    ECRLogger.logError(fnName, "skipping msg, ACK or NACK expected, seqNo = " + ack.comSeqNo);
                }
                // Ticks are 100 ns, so dividing by TicksPerMillisecond gives milliseconds, the
                // unit of ACK_TIMEOUT.
                elapsedTime = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }
            ECRLogger.logInfo(fnName, "ACK timed out");
            return false;
        }

        /// <summary>
        /// Waits for an incoming message with matching sequence number for the time specified in timeout
        /// </summary>
        /// <param name="seqNo">required sequence number. Messages with unmatched sequence number are skipped</param>
        /// <param name="timeout">number of milliseconds to wait for the message</param>
        /// <returns>received message</returns>
        private ECRMessage receiveMsg(byte seqNo, long timeout)
        {
            // Returns null if nothing with the matching sequence number arrives in time, and the
            // public calls then return null.
            string fnName = "receiveMsg";

            ECRMessage msg = null;
            long elapsedTime = 0;
            long start = DateTime.Now.Ticks;

            while (elapsedTime < timeout)
            {
                // The inner call waits for any message with the full timeout, so the total wait
                // can run up to about twice the timeout.
                msg = this.receiveMsg(timeout);
                if (msg == null)
                {
                    Thread.Sleep(1);
                }
                else if (seqNo != msg.comSeqNo)
                {
                    ECRLogger.logError(fnName, "seqNo mismatch: " + seqNo + " != " + msg.comSeqNo + ", skipping message");
                    msg = null;
                }
                else
                {
                    // ACK, NACK and data messages all end the wait in the same way. The caller
                    // tells them apart by comType.
                    if (msg.comType == ACK)
                    {
                        ECRLogger.logDebug(fnName, "received ACK");
                        break;
                    }
                    if (msg.comType == NACK)
                    {
                        ECRLogger.logError(fnName, "received NACK");
                        break;
                    }
                    ECRLogger.logDebug(fnName, "received MESSAGE");
                    break;
                }
                elapsedTime = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }

            if (msg == null)
            {
                ECRLogger.logError(fnName, "timed out");
            }
            return msg;
        }

        /// <summary>
        /// Wait for incoming message for the time specified in timeout.
        /// </summary>
        /// <param name="timeout">time to wait for an incoming message</param>
        /// <returns>returns received message</returns>
        private ECRMessage receiveMsg(long timeout)
        {
            // Polls the shared queue once per millisecond and returns the first message of any
            // kind, or null after timeout milliseconds.
            string fnName = "receiveMsg";

            ECRMessage msg = null;
            long elapsedTime = 0;
            long start = DateTime.Now.Ticks;

            while (elapsedTime < timeout)
            {
                // The lock is held only for the check and the dequeue, so the read thread is never
                // blocked during the sleep.
                lock (rxMsgs)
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
                    ECRLogger.logDebug(fnName, "received RESPONSE");
                    break;
                }
                elapsedTime = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }
            if (msg == null)
            {
                /* suppress timed out messages unles debug mode is on */
                ECRLogger.logDebug(fnName, "timed out");
            }
            return msg;
        }

        /// <summary>
        /// Perform a payment transaction for specified amount
        /// </summary>
        /// <param name="totalAmount">Amount to charge for the transaction</param>
        /// <param name="szInvoice">invoice number</param>
        /// <param name="szAccount">account number</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> Payment(double totalAmount, string szInvoice, string szAccount, string ecrRefNo)
        {
            string fnName = "Payment";

            // Unlike the other commands, this call has no try/catch, so port and encoding
            // exceptions reach the caller. A reply that does not come in time gives null.
            byte msgSeqNo = this.comSeqNo;
            ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Payment);
            cmd.addField(ECRField.TransAmount, totalAmount);
            if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);
            if (szInvoice != null) cmd.addField(ECRField.Invoice, szInvoice);
            if (szAccount != null)
            {
                cmd.addField(ECRField.Account, szAccount);
                // The account number is written to the error log.
                ECRLogger.logError("szAccount", szAccount);
            }

            byte[] msg = cmd.encode();
            if (!sendMsg(msg))
            {
                ECRLogger.logError(fnName, "failed");
                return null;
            }
            ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

            return response?.fields;
        }

        private bool sendPing()
        {
            string fnName = "sendPing()";

            byte msgSeqNo = this.comSeqNo;
            ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Ping);
            cmd.addField(ECRField.PPPing, "0000");

            byte[] msg = cmd.encode();
            if (!sendMsg(msg))
            {
                ECRLogger.logError(fnName, "failed");
                return false;
            }

            ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);
            // The reply fields are only logged. The method returns false when no reply comes in
            // time.
            if (response == null) return false;
            foreach (ECRField fld in response.fields.Keys)
            {
                ECRLogger.logDebug(fnName, fld.ToString() + " = " + response.fields[fld].ToString());

            }

            return true;
        }

        private ECRMessage sendPong()
        {
            string fnName = "sendPong()";

            byte msgSeqNo = this.comSeqNo;
            ECRCommand cmd = new ECRCommand(ECRT1000.fnName.Ping);
            cmd.addField(ECRField.PPPing, "0000");

            byte[] msg = cmd.encode();
            if (!sendMsg(msg))
            {
                ECRLogger.logError(fnName, "failed");
                return null;
            }

            return this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);
        }

        private void backThreadSendACK()
        {
            // A single raw ACK byte is sent, with no frame around it.
            port.Write(new byte[] { ACK }, 0, 1);
            ECRLogger.logDebug("backThreadSendACK()", "ACK sent");
        }

        private void backThreadSendNACK()
        {
            port.Write(new byte[] { NACK }, 0, 1);
            ECRLogger.logDebug("backThreadSendNACK()", "NACK sent");
        }

        /// <summary>
        /// Byte-by-byte state machine. A value of -1 or null means that part of the frame has not
        /// been read yet. Each step reads its part, loops again, and after a full frame all parts
        /// are reset.
        /// </summary>
        private void backThreadPortRead()
        {
            string fnName = "backThreadPortRead()";

            ECRLogger.logDebug(fnName, "serial port read thread started");
            int msgHeader = -1;
            int msgWordCount = -1;
            int msgSeqNo = -1;
            int msgChecksum = -1;
            byte[] msgData = null;

            while (this.readThreadContinue)
            {
                // The thread outlives the open port and keeps polling until readThreadContinue is
                // cleared.
                if (port == null || !port.IsOpen)
                {
                    Thread.Sleep(1);
                    continue;
                }

                if (port.BytesToRead == 0)
                {
                    Thread.Sleep(1);
                    continue;
                }
                if (msgHeader == -1)  //acquire message header
                {

                    msgHeader = port.ReadByte();

                    // The terminal's ACK and NACK are single bytes with no frame. They are queued
                    // as header-only messages, so receiveACK can find them in the same queue as
                    // replies.
                    if ((msgHeader == ACK) || (msgHeader == NACK))
                    {
                        ECRLogger.logDebug(fnName, ((msgHeader == ACK) ? "ACK" : "NACK") + " received");
                        lock (rxMsgs)
                        {
                            rxMsgs.Enqueue(new ECRMessage((byte)msgHeader));
                        }
                        msgHeader = -1;
                        continue;
                    }
                    else if (msgHeader == SOH)
                    {
                        ECRLogger.logDebug(fnName, "SOH received");
                        // Only SOH starts a frame. The header stays set, so the next passes read
                        // the length.
                        continue;
                    }
                    else
                    {
                        ECRLogger.logError(fnName, "protocol error, invalid header byte: " + msgHeader);
                        // On an unexpected first byte, the whole input buffer is dropped so
                        // reading restarts at a later SOH. Bytes of a following frame already
                        // buffered are lost too.
                        port.DiscardInBuffer();
                        msgHeader = -1;
                        continue;
                    }
                }
                if (msgWordCount == -1) //acquire word count (2 words)
                {
                    // Both length bytes must be present before reading, so the two ReadByte calls
                    // never block.
                    if (port.BytesToRead < 2)
                    {
                        Thread.Sleep(1);
                        continue;
                    }
                    msgWordCount = port.ReadByte();
                    // The length is big-endian, matching sendMsg. For example, 0x00 0x0B gives 11.
                    msgWordCount = (msgWordCount << 8) | port.ReadByte();
                    continue;
                }

                if (msgSeqNo == -1)  //acquire seq No
                {
                    msgSeqNo = port.ReadByte();
                    ECRLogger.logDebug(fnName, "seqNo = " + msgSeqNo);

                    continue;
                }

                if (msgData == null)  // acquire data
                {
                    // The sequence byte is already consumed, so the remaining frame is the data
                    // (count - 1) plus the trailing byte, which is exactly msgWordCount bytes.
                    // Waiting for all of them lets the checksum ReadByte below return at once.
                    if (port.BytesToRead < msgWordCount)        //msgWordCount is SeqNo (1 byte) + data (length - 1)
                    {
                        Thread.Sleep(1);
                        continue;
                    }

                    // A count of 11 gives 10 data bytes. A count of 0 gives a negative size here
                    // and throws.
                    msgData = new byte[msgWordCount - 1];
                    port.Read(msgData, 0, msgData.Length);

                    continue;
                }

                if (msgChecksum == -1)  //last byte on the buffer
                {
                    // The trailing byte is read and logged but not compared with anything.
                    msgChecksum = port.ReadByte();
                }

                //at this stage the whole message has been received

                ECRLogger.logInfo(fnName, string.Format("received msg: msgHeader = {0}, msgWordCount = {1}, msgSeqNo = {2}, " +
                                                        "msgChecksum = {3}, msgData = {4}",
                                                         msgHeader, msgWordCount, msgSeqNo, msgChecksum, ECRHelper.bytesToHex(msgData)));

                lock (rxMsgs)
                {
                    ECRLogger.logInfo(fnName, "Call Here");
                    // The header byte is SOH for every data frame queued here, which is how these
                    // differ from the header-only ACK/NACK entries.
                    rxMsgs.Enqueue(new ECRMessage((byte)msgHeader, (byte)msgSeqNo, msgData));
                }

                // Every complete frame is acknowledged once it is queued, whatever its content.
                backThreadSendACK();

                // All state is reset together, so the next byte is read as a new header.
                msgHeader = -1;
                msgWordCount = -1;
                msgSeqNo = -1;
                msgChecksum = -1;
                msgData = null;
            }

            ECRLogger.logDebug(fnName, "Read thread stopped");
        }
        /// <summary>
        /// Perform a pos transaction for specified JSON of customer debit card
        /// </summary>
        /// <param name="szJSon">QR code JSON string</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> QRCode(string szJSon, string Mobile, string EncryptedPan,string szRRN, string ecrRefNo)
        {
            string fnName = "SendJSon()";

            byte msgSeqNo = this.comSeqNo;
            // Command code 0x25 has no name in fnName. The fields are the same as in VATMobile,
            // which differs only by code 0x26.
            ECRCommand cmd = new ECRCommand((ECRT1000.fnName)0x25);
            if (szJSon != null)
            {
                cmd.addField(ECRField.QRCode, szJSon);

                // Only the length of the JSON is logged, not its content.
                ECRLogger.logError("szJSon : ", szJSon.Length.ToString());
            }
            if (Mobile != null) cmd.addField(ECRField.Mobile, Mobile);
            if (EncryptedPan != null) cmd.addField(ECRField.EncryptedPan, EncryptedPan);
            if (szRRN != null) cmd.addField(ECRField.RRN, szRRN);
            if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

            byte[] msg = cmd.encode();
            if (!sendMsg(msg))
            {
                ECRLogger.logError(fnName, "failed");
                return null;
            }

            ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

            return response?.fields;
        }
        /// <summary>
        /// Perform a VAT Transaction for specified JSON of customer debit card
        /// </summary>
        /// <param name="szJSon">QR code JSON string</param>
        /// <param name="ecrRefNo">reference number for the transaction</param>
        /// <returns>Dictionary of result fields</returns>
        public Dictionary<ECRField, Object> VATMobile(string szJSon, string Mobile, string EncryptedPan, string szRRN, string ecrRefNo)
        {
            string fnName = "VATMobile()";

            byte msgSeqNo = this.comSeqNo;
            ECRCommand cmd = new ECRCommand((ECRT1000.fnName)0x26);
            if (szJSon != null)
            {
                cmd.addField(ECRField.QRCode, szJSon);

                ECRLogger.logError("szJSon : ", szJSon.Length.ToString());
            }
            if (Mobile != null) cmd.addField(ECRField.Mobile, Mobile);
            if (EncryptedPan != null) cmd.addField(ECRField.EncryptedPan, EncryptedPan);
            if (szRRN != null) cmd.addField(ECRField.RRN, szRRN);
            if (ecrRefNo != null) cmd.addField(ECRField.ECRRefNo, ecrRefNo);

            byte[] msg = cmd.encode();
            if (!sendMsg(msg))
            {
                ECRLogger.logError(fnName, "failed");
                return null;
            }

            ECRMessage response = this.receiveMsg(msgSeqNo, this.MSG_TIMEOUT);

            return response?.fields;
        }

    }


}
