/*
 * Drives a payment terminal over a serial line: each public operation encodes an ECRCommand,
 * frames it under a fresh sequence number, waits for a one-byte ACK and then for the terminal's
 * reply frame, and returns that frame's fields. A reader thread started by Connect parses incoming
 * bytes. It puts lone ACK/NACK bytes on a control queue and puts frames on the queue that sendMsg
 * created for their sequence number. A reply with the COMM_ISO8583 function is relayed to a host
 * over TCP or TLS, the host's answer is sent back under the same number, and waiting continues.
 * Connect must come before any operation.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Net.Security;
using System.Collections.Generic;
using System.Threading;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Security.Authentication; 
using System.IO.Ports;


namespace P400DORMENEX
{
    /// <summary>
    /// One instance owns one serial port. The calling thread and the reader thread share data only
    /// through rxMsgs and ctrlMsgs, and each is guarded by locking the collection itself. Every
    /// operation blocks its caller until a reply arrives, a timeout passes or an exception is
    /// caught.
    /// </summary>
    public class ECRLib
    {
        /// <summary>
        /// Milliseconds to wait for the terminal's ACK or NACK byte after each frame, compared
        /// against elapsed wall-clock milliseconds in receiveACK. Connect overwrites it from its
        /// AckTimeOut seconds, so the default 5 becomes 5000.
        /// </summary>
        private long ACK_TIMEOUT = 5 * 1000; // 5s
        /// <summary>
        /// Milliseconds each operation waits for a reply frame. The 200 s initial value holds only
        /// until Connect, whose default TimeOut of 60 sets it to 60000.
        /// </summary>
        private long MSG_TIMEOUT = 200 * 1000; // 200s

        private SerialPort port = null;
        private Thread readThread = null;
        /// <summary>
        /// Reply queues keyed by frame sequence number. sendMsg creates the entry before writing,
        /// the reader thread enqueues frames whose number matches, and most operations remove the
        /// entry when finished. Frames for a number with no entry are logged and dropped but still
        /// ACKed.
        /// </summary>
        private Dictionary<byte, Queue<ECRMessage>> rxMsgs = null;
        /// <summary>
        /// ACK and NACK bytes received from the terminal. They carry no sequence number, so
        /// receiveACK takes whichever one is queued first.
        /// </summary>
        private Queue<ECRMessage> ctrlMsgs = null;
        /// <summary>
        /// Checked by backThreadPortRead on every pass; Disconnect clears it to end that loop.
        /// </summary>
        private bool readThreadContinue = true;

        /// <summary>
        /// Frame start byte. ACK and NACK are sent and received as single bytes outside any frame.
        /// </summary>
        public const byte SOH = 0x01;
        public const byte ACK = 0x06;
        public const byte NACK = 0x15;
        public ECRLib()
        {
            // The port object is created once and reused across Connect/Disconnect cycles; only
            // its settings change.
            port = new SerialPort();
            rxMsgs = new Dictionary<byte, Queue<ECRMessage>>();
            ctrlMsgs = new Queue<ECRMessage>();
        }

        /// <summary>
        /// Runs on the finalizer thread when the instance is collected, stopping the reader and
        /// closing the port if that has not already happened.
        /// </summary>
        ~ECRLib()
        {
            Disconnect();
        }

        private static void DataReceivedHandler(
                       object sender,
                       SerialDataReceivedEventArgs e)
        {
            SerialPort sp = (SerialPort)sender;
            string indata = sp.ReadExisting();
            ECRLogger.logError("DataReceivedHandler", indata);
        }
        /// <summary>
        /// Configures and opens the port, then starts the reader thread. Timeouts are given in
        /// seconds and stored in milliseconds. Parity comes from the caller, while stop bits are
        /// fixed at one. Returns false, after logging, when the port is already open or opening
        /// fails.
        /// </summary>
        public bool Connect(string portName = "COM1", int BaudRate = 19200, int Data = 8, Parity ParityNone = Parity.None, int TimeOut = 60, int AckTimeOut = 5)
        {
            string TAG = "Connect";

            // An already open port is left untouched and reported as failure.
            if (port == null || port.IsOpen)
            {
                ECRLogger.logError(TAG, "Serial port already connected");
                return false;
            }
            try
            {
                // The timeouts are assigned before Open, so they change even when opening then
                // fails.
                MSG_TIMEOUT = TimeOut * 1000;
                ACK_TIMEOUT = AckTimeOut * 1000;
                port.BaudRate = BaudRate;
                port.DataBits = Data;
                port.StopBits = StopBits.One;
                port.Parity = ParityNone;
                port.PortName = portName;
                // Open reports an inaccessible or busy port as UnauthorizedAccessException, I/O
                // trouble as IOException and a bad name or setting as ArgumentException; each is
                // logged and turned into false. Exception types not listed here reach the caller.
                port.Open();
            }
            catch (UnauthorizedAccessException e)
            {
                ECRLogger.logError(TAG, e.Message);
                return false;
            }
            catch (IOException e)
            {
                ECRLogger.logError(TAG, e.Message);
                return false;
            }
            catch (ArgumentException e)
            {
                ECRLogger.logError(TAG, e.Message);
                return false;
            }

            // Disconnect sets readThread back to null, so a later Connect starts a fresh reader. A
            // background thread does not keep the process alive at exit.
            if (readThread == null)
            {
                readThread = new Thread(backThreadPortRead);
                readThread.IsBackground = true;
                // Reset here because an earlier Disconnect left it false, which would end the new
                // thread's loop at once.
                readThreadContinue = true;
                readThread.Start();
                ECRLogger.logDebug(TAG, String.Format("Port [{0}]/[{1}]", portName, BaudRate));
            }
            return true;
        }

        /// <summary>
        /// Stops the reader before closing the port, then discards pending bytes in both directions
        /// and closes. A second call does nothing further, because readThread is null and the port
        /// is no longer open.
        /// </summary>
        public void Disconnect()
        {
            string TAG = "Disconnect";

            if (readThread != null)
            {
                readThreadContinue = false;
                // The reader sleeps 1 ms between polls and checks the flag on each pass, so Join
                // returns once its current pass ends.
                Thread.Sleep(100);
                readThread.Join();
                readThread = null;
            }
            if (port != null)
            {
                if (port.IsOpen)
                {
                    // Bytes not yet read or written are thrown away rather than left for the next
                    // Connect.
                    port.DiscardInBuffer();
                    port.DiscardOutBuffer();
                    port.Close();
                    ECRLogger.logDebug(TAG, "Closed");
                }

            }

        }

        /// <summary>
        /// Reports only whether the port is open; it does not contact the terminal.
        /// </summary>
        public bool isConnected()
        {
            if (port == null) return false;
            if (port.IsOpen == false) return false;
            return true;
        }

        /// <summary>
        /// Static, so every ECRLib instance in the process draws sequence numbers from this one
        /// counter.
        /// </summary>
        static byte comSeqNo = 0;

        void IncSeqNo()
        {
            // The byte cast wraps 255 to 0, so numbers repeat every 256 operations. The counter
            // starts at 0 and is incremented before use, so the first operation uses 1.
            comSeqNo = (byte)(comSeqNo + 1);
            if (comSeqNo > 0xFF)
                comSeqNo = 0;
        }

        /// <summary>
        /// Sends a sale for amount and returns the terminal's reply fields. It returns null on send
        /// failure, timeout, relay failure or any exception. A null ecrRefNo or merchantIndex
        /// leaves that field out of the command. Most other operations repeat these steps: take a
        /// sequence number, encode, sendMsg, loop on receiveMsg while relaying ISO 8583 requests,
        /// then drop the reply queue.
        /// </summary>
        public Dictionary<ECRField, object> Sale(double amount, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "Sale()";
            try
            {

                /*
                 * create command packet and wrap into protocol packet
                 */
                IncSeqNo();
                // Copied to a local because the static counter can be advanced by another call
                // before this one finishes, and every later step must use the same number.
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_SALE);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                // sendMsg returns only after the terminal answers the frame. False means a NACK,
                // or no ACK within ACK_TIMEOUT.
                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                ECRLogger.logDebug(TAG, String.Format("MSG_TIMEOUT = {0}, ACK_TIMEOUT {1}", MSG_TIMEOUT, ACK_TIMEOUT));

                ECRMessage res;
                // The terminal may ask for several host exchanges before its final reply. Each
                // COMM_ISO8583 frame is relayed and answered under the same number, and the loop
                // then waits again. The first frame with any other function ID ends the loop and
                // becomes the result.
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    // receiveMsg returns null only after MSG_TIMEOUT milliseconds pass with no
                    // frame for this number.
                    if (res == null)
                    {
                        ECRLogger.logError(TAG, "receiveMsg null result");
                        return null;
                    }

                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        // res is passed by ref, but isoSendReceive only reads its fields; the next
                        // iteration fetches the following frame into it.
                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) {
                            ECRLogger.logError(TAG, "isoSendReceive ret null");
                            return null;
                        }
                    }
                    else
                    {
                        break;
                    }
                }

                // After removal, later frames carrying this number are logged as having no queue
                // instead of piling up; the reader still ACKs them.
                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                // The dictionary comes from the final frame, so its keys are whatever the terminal
                // put in that reply.
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }



        /// <summary>
        /// Same exchange as Sale, sent under EDC_FUNC_UMONEY. bCard must equal "1" to add EntryMode
        /// "1"; any other value, null included, sends no entry mode. If the receive times out, res
        /// is null and reading its function ID throws; the catch below turns that into a null
        /// result.
        /// </summary>
        public Dictionary<ECRField, object> UMoney(double amount, string ecrRefNo, string bCard = "0")
        {
            string TAG = "UMoney()";

            try
            {

                /*
                 * create command packet and wrap into protocol packet
                 */
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_UMONEY);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                if (bCard == "1")
                {
                    cmd.addField(ECRField.EntryMode, "1");
                }

 

                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }


                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Settlement variant under EDC_FUNC_UMONSETTLE. It sends only the host index and reference
        /// number, each omitted when null, with no amount or merchant index.
        /// </summary>
        public Dictionary<ECRField, object> UMoneySettle(string hostIndex, string ecrRefNo)
        {
            string TAG = "UMoneySettle()";

            try
            {

                /*
                 * create command packet and wrap into protocol packet
                 */
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_UMONSETTLE);
                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }

                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }


                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Sale with an explicit card-type field. It is "F" when enableFoodCard is true and "N"
        /// otherwise, so this overload always sends CardType, while the other Sale never does.
        /// </summary>
        public Dictionary<ECRField, object> Sale(double amount, bool enableFoodCard, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "Sale()";

            try
            {
 
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_SALE);
                cmd.addField(ECRField.TransAmount, amount);
                if (enableFoodCard)
                    cmd.addField(ECRField.CardType, "F");
                else
                cmd.addField(ECRField.CardType, "N");

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }


                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        //Deposit
        public Dictionary<ECRField, object> Deposit(double amount, string ecrRefNo, string merchantIndex = "0")
        {
            // Deposit under EDC_FUNC_DEPOSIT, sending the amount plus the optional reference and
            // merchant index. The rest of the flow matches Sale.
            string TAG = "Deposit()";

            try
            {
              
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_DEPOSIT);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }


                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// A single request and reply under EDC_FUNC_IDCARD, with only the optional reference
        /// number. There is no relay loop, so whatever frame arrives first is returned, even a
        /// COMM_ISO8583 one. A timeout leaves res null, and the exception from reading its fields
        /// is caught and gives null.
        /// </summary>
        public Dictionary<ECRField, object> IDCard(string ecrRefNo)
        {
            string TAG = "IDCard()";

            try
            {

                /*
                 * create command packet and wrap into protocol packet
                 */
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_IDCARD);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                var res = receiveMsg(seqNo, MSG_TIMEOUT);
                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        //CashAdv
        public Dictionary<ECRField, object> CashAdv(double amount, string ecrRefNo, string merchantIndex = "0")
        {
            // Cash advance under EDC_FUNC_CASHADV; apart from the function code the request
            // matches Sale.
            string TAG = "CashAdv()";

            try
            {
              
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_CASHADV);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }
                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }
        /// <summary>
        /// Refund under EDC_FUNC_REFUND, with the same fields and reply handling as Sale.
        /// </summary>
        public Dictionary<ECRField, object> Refund(double amount, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "Refund()";

            try
            {
               
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_REFUND);
                cmd.addField(ECRField.TransAmount, amount);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        //CashBack
        public Dictionary<ECRField, object> CashBack(double totalAmount, double cashAmount, string ecrRefNo, string merchantIndex = "0")
        {
            // Sends two amounts: totalAmount as TransAmount and cashAmount as AdditionalAmount;
            // the terminal decides how they relate. A timed-out receive returns null here
            // directly.
            string TAG = "CashBack()";

            try
            {
   
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_CASHBACK);
                cmd.addField(ECRField.TransAmount, totalAmount);
                cmd.addField(ECRField.AdditionalAmount, cashAmount);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res == null) return null;
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        //Void
        public Dictionary<ECRField, object> Void(string traceNum, string passw, string ecrRefNo, string merchantIndex = "0")
        {
            // traceNum identifies the original transaction and is added without a null check. The
            // password, reference and merchant index are each omitted when null.
            string TAG = "Void()";

            try
            {
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_VOID);
                cmd.addField(ECRField.TraceNumber, traceNum);

                if (passw != null)
                {
                    cmd.addField(ECRField.Password, passw);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }
        //PreAuthorization
        public Dictionary<ECRField, object> PreAuthorization(double transAmount, string ecrRefNo, string merchantIndex = "0")
        {
            // Pre-authorisation under EDC_FUNC_PREAUTH with the amount, optional reference and
            // merchant index.
            string TAG = "PreAuthorization()";

            try
            {
    
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_PREAUTH);
                cmd.addField(ECRField.TransAmount, transAmount);
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

              
                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        //Completion
        public Dictionary<ECRField, object> Completion(double transAmount, string hostRefNo, string ecrRefNo, string merchantIndex = "0")
        {
            // Completion under EDC_FUNC_AUTHCOMP. hostRefNo is carried in the RRN field next to
            // the amount whenever it is not null.
            string TAG = "Completion()";

            try
            {
              
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_AUTHCOMP);
                cmd.addField(ECRField.TransAmount, transAmount);
           
                if (hostRefNo != null)
                {
                    cmd.addField(ECRField.RRN, hostRefNo);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

               
                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Settlement under EDC_FUNC_SETTLE sends no amount. Host index, reference and merchant
        /// index are each optional.
        /// </summary>
        public Dictionary<ECRField, object> Settlement(string hostIndex, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "settlement()";

            try
            {
               
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_SETTLE);

                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

           
                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Sends a command with no fields at all. The relay loop still runs, because the terminal
        /// may contact a host before answering.
        /// </summary>
        public Dictionary<ECRField, object> BalanceInquiry()
        {
            string TAG = "BalanceInquiry()";

            try
            {

                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_BALANCE);

                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Logon under EDC_FUNC_LOGON, using the same three optional fields as Settlement.
        /// </summary>
        public Dictionary<ECRField, object> Logon(string hostIndex, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "Logon()";

            try
            {

                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_LOGON);

                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }


        /// <summary>
        /// Same request shape as Logon, sent under EDC_FUNC_EWKDOWNLOAD. It logs at info level once
        /// the frame is ACKed and before the reply wait starts.
        /// </summary>
        public Dictionary<ECRField, object> EwkDownload(string hostIndex, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "EwkDownload()";

            try
            {
      
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_EWKDOWNLOAD);

                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }
                ECRLogger.logInfo(TAG, "Call from EwkDownload");

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Same request shape as Logon, sent under EDC_FUNC_KEYDOWNLOAD, with the same info log
        /// after the ACK.
        /// </summary>
        public Dictionary<ECRField, object> KeyDownload(string hostIndex, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "KeyDownload()";

            try
            {
          
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_KEYDOWNLOAD);

                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }
                ECRLogger.logInfo(TAG, "Call from KeyDownload");

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Same request shape as Logon, sent under EDC_FUNC_HSMDOWNLOAD. Host exchanges during the
        /// download go through the relay loop like any other.
        /// </summary>
        public Dictionary<ECRField, object> HSMDownload(string hostIndex, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "HSMDownload()";

            try
            {
           
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_HSMDOWNLOAD);

                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }

                ECRLogger.logInfo(TAG, "Call from HSMDownload");

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// szJson is passed unchanged in the BinList field when not null; its content is not parsed
        /// here.
        /// </summary>
        public Dictionary<ECRField, object> CardAcquisition(string szJson, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "CardAcquisition()";

            try
            {
       
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_CARDACQUISITION);
           
                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (szJson != null)
                {
                    cmd.addField(ECRField.BinList, szJson);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }
                ECRLogger.logInfo(TAG, "Call from CardAcquisition");

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }
        
        /// <summary>
        /// Requests the terminal's last transaction with the optional reference and merchant index,
        /// and returns the reply fields as received.
        /// </summary>
        public Dictionary<ECRField, object> LastTransaction(string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "LastTransaction()";

            try
            {
           
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_LASTTRANSACTION);

                if (ecrRefNo != null)
                {
                    cmd.addField(ECRField.ECRRefNo, ecrRefNo);
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }
                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }
                ECRLogger.logInfo(TAG, "Call from LastTransaction");

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }
        /// <summary>
        /// An ordinary request and reply with no fields and its own sequence number. It waits for
        /// the ACK and the final reply exactly like the other operations.
        /// </summary>
        public Dictionary<ECRField, object> Abort()
        {
            string TAG = "Abort()";

            try
            {
        
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_ABORT);

                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }
                ECRLogger.logInfo(TAG, "Call from Abort");

                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Relays one ISO 8583 request from the terminal to a host and forwards the host's answer.
        /// Host address, port, connection type, length and payload come from the frame's fields,
        /// with built-in defaults where a field is missing. Returns false only when forwarding the
        /// answer to the terminal fails. A failed or empty host exchange returns true without
        /// sending anything, and the caller then waits for the terminal's next frame.
        /// </summary>
        public bool isoSendReceive(byte seqNo, ref  ECRMessage msg)
        {
            string TAG = "ISO8583";

            string szHostIP = "192.168.1.4";
            string szPortNum = "4202";
            string szConType = "TCP";
            string szMsgLen = "0";

            byte[] hexSendMsg = new byte[4096];
            byte[] hexRcvMsg = new byte[4096];

            // Each field is cast directly, so a field holding another type throws
            // InvalidCastException, which goes to the calling operation's handler.
            if (msg.fields.ContainsKey(ECRField.ISO8583HostIP))
            {
                szHostIP = (string)msg.fields[ECRField.ISO8583HostIP];
                ECRLogger.logDebug(TAG, String.Format("Host IP {0}", szHostIP));
            }
            if (msg.fields.ContainsKey(ECRField.ISO8583Port))
            {
                szPortNum = (string)msg.fields[ECRField.ISO8583Port];
                ECRLogger.logDebug(TAG, String.Format("Host Port {0}", szPortNum));
            }
            if (msg.fields.ContainsKey(ECRField.DDTD))
            {
                szConType = (string)msg.fields[ECRField.DDTD];
                ECRLogger.logDebug(TAG, String.Format("Host ConType {0}", szConType));
            }
            if (msg.fields.ContainsKey(ECRField.ISO8583MsgLen))
            {
                szMsgLen = (string)msg.fields[ECRField.ISO8583MsgLen];
                ECRLogger.logDebug(TAG, String.Format("Msg Len {0}", szMsgLen));
            }
            // ISO8583Msg is the one byte-array field read here. It replaces the preallocated
            // buffer and becomes the exact bytes sent to the host.
            if (msg.fields.ContainsKey(ECRField.ISO8583Msg))
            {
                hexSendMsg = (byte[])msg.fields[ECRField.ISO8583Msg];
                ECRLogger.logDebug(TAG, String.Format("hexSendMsg {0}", ECRHelper.bytesToHex(hexSendMsg)));
            }

            // Int32.Parse throws FormatException on non-numeric port or length text. StartClient
            // returns the number of bytes received, or -1 when connecting, the handshake or I/O
            // throws.
            int hexRecvMsgLen = StartClient(szHostIP, Int32.Parse(szPortNum), szConType, Int32.Parse(szMsgLen), hexSendMsg, hexRcvMsg);

            if (hexRecvMsgLen > 0)
            {
                // The 4096-byte receive buffer is trimmed to the bytes actually read before
                // wrapping; for example, 52 bytes received gives a 52-byte ShortResponse.
                byte[] ShortResponse = new byte[hexRecvMsgLen];
                Array.Copy(hexRcvMsg, 0, ShortResponse, 0, hexRecvMsgLen);

                var cmd = new ECRCommand(ECRFunction.COMM_ISO8583);
                cmd.addField(ECRField.ISO8583Msg, ShortResponse);
                var replyMsg = cmd.encode();
                // The answer goes out under the terminal's sequence number rather than a new one.
                // sendMsg also gives that number a fresh, empty reply queue.
                if (sendMsg(seqNo, replyMsg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return false;
                }
            }
            return true;
        }
        //BatchTotal
        public Dictionary<ECRField, object> BatchTotal(string hostIndex, string merchantIndex = "0")
        {
            // Requests batch totals. When hostIndex is null, the command carries host index "0"
            // and host name "DEMOHOST" instead of leaving the field out. merchantIndex is omitted
            // when null, and no ECR reference number is sent.
            string TAG = "BatchTotal()";

            try
            {
              
                IncSeqNo();
                byte seqNo = comSeqNo;
                var cmd = new ECRCommand(ECRFunction.EDC_FUNC_BATCHTOTAL);
                if (hostIndex != null)
                {
                    cmd.addField(ECRField.HostIndex, hostIndex);
                }
                else
                {
                    cmd.addField(ECRField.HostIndex, "0");
                    cmd.addField(ECRField.HostName, "DEMOHOST");
                }
                if (merchantIndex != null)
                {
                    cmd.addField(ECRField.MerchantIndex, merchantIndex);
                }

                var msg = cmd.encode();

                if (sendMsg(seqNo, msg) == false)
                {
                    ECRLogger.logError(TAG, "failed");
                    return null;
                }




                ECRMessage res;
                while (true)
                {
                    res = receiveMsg(seqNo, MSG_TIMEOUT);
                    if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                    {

                        bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                        if (!ret) return null;
                    }
                    else
                    {
                        break;
                    }
                }

                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                        rxMsgs.Remove(seqNo);
                    }
                }
                return res.fields;
            }
            catch (Exception e)
            {
                ECRLogger.logException(TAG, e);
                return null;
            }
        }

        /// <summary>
        /// Frames msg as SOH, a two-byte big-endian length, the sequence number, the payload and a
        /// closing byte, writes the frame and waits for the terminal's ACK. The length counts the
        /// sequence byte plus the payload; for example, a 10-byte payload gives len 11, written as
        /// 0x00 0x0B, in a 15-byte frame.
        /// </summary>
        private bool sendMsg(byte seqNo, byte[] msg)
        {
            string TAG = "WRITE";

            byte[] frame = new byte[msg.Length + 5];
            uint len = (uint)(msg.Length + 1);
            frame[0] = SOH;
            frame[1] = (byte)(len >> 8);
            frame[2] = (byte)len;
            frame[3] = seqNo;
            Array.Copy(msg, 0, frame, 4, msg.Length);
            // Closing byte; backThreadPortRead reads the matching byte of incoming frames into
            // lrc.
            frame[frame.Length - 1] = 0xFF;

            ECRLogger.logDebug(TAG, String.Format("HexData [{0}]", ECRHelper.bytesToHex(frame)));

            // Bytes the reader thread has not consumed yet are discarded before the new frame goes
            // out.
            port.DiscardInBuffer();
            port.DiscardOutBuffer();
            // The reply's queue is there before the frame goes out, so a reply right after the ACK
            // finds it.
            lock (rxMsgs) rxMsgs[seqNo] = new Queue<ECRMessage>();
            // Any queue already held under this number is replaced by the line above, so frames
            // still waiting in it are dropped.
            port.Write(frame, 0, frame.Length);

            // ACK bytes are not tied to a sequence number, so any ACK already queued on ctrlMsgs
            // counts as acknowledging this frame.
            return receiveACK(seqNo);
        }

        /// <summary>
        /// Waits up to ACK_TIMEOUT for a control byte and returns true on ACK, false on NACK or
        /// timeout. Each receiveCtrlMsg call can itself wait the full ACK_TIMEOUT. When nothing
        /// arrives, the first call uses the whole budget and the loop ends after one pass; with
        /// 5000 ms, that means false about 5 s after the write.
        /// </summary>
        private bool receiveACK(int seqNo)
        {
            string TAG = "CTRL";

            long elapsed = 0;
            long start = DateTime.Now.Ticks;

            while (elapsed < ACK_TIMEOUT)
            {
                var res = receiveCtrlMsg(ACK_TIMEOUT);
                if (res == null)
                {
                    Thread.Sleep(1);
                }
                else if (res.comType == ACK)
                {
                    ECRLogger.logWarning(TAG, String.Format("ACK[{0}]", seqNo));
                    return true;
                }
                else
                    if (res.comType == NACK)
                {
                    ECRLogger.logWarning(TAG, String.Format("NACK[{0}]", seqNo.ToString()));
                    return false;
                }
                else
                {
                    ECRLogger.logError(TAG, "skipping msg, ACK or NACK expected, seqNo = " + seqNo.ToString());
                }
                // Ticks are 100 ns units, so dividing by TicksPerMillisecond (10,000) gives
                // milliseconds comparable with ACK_TIMEOUT.
                elapsed = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }
            ECRLogger.logError(TAG, String.Format("ACK timed out[{0}]", seqNo));
            return false;
        }

        /// <summary>
        /// Waits up to timeout milliseconds for the next frame on seqNo's queue and returns it, or
        /// null. Apart from a sequence mismatch, every branch breaks out, so the first frame taken
        /// ends the wait whatever its type.
        /// </summary>
        private ECRMessage receiveMsg(byte seqNo, long timeout)
        {
            string TAG = "receiveMsg";
            ECRMessage res = null;
            long elapsed = 0;
            long start = DateTime.Now.Ticks;

            while (elapsed < timeout)
            {

                res = receiveQueue(seqNo, timeout);
                if (res == null)
                {
                    Thread.Sleep(1);
                }
                else if (seqNo != res.comSeqNo)
                {
                    ECRLogger.logError(TAG, "seqNo mismatch: " + seqNo.ToString() + " != " + res.comSeqNo.ToString() + ", skipping message");
                    res = null;
                }
                else if (res.comType == ACK)
                {
                    ECRLogger.logDebug(TAG, "received ACK");
                    break;
                }
                else
                    if (res.comType == NACK)
                {
                    ECRLogger.logError(TAG, "received NACK");
                    break;
                }
                else
                {
                    ECRLogger.logDebug(TAG, String.Format("received MESSAGE[{0}]", seqNo));
                    break;
                }
                elapsed = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }

            if (res == null)
            {
                ECRLogger.logError(TAG, String.Format("timed out [{0}]", timeout));
            }
            return res;
        }

        /// <summary>
        /// Loads the certificate stored in this assembly as a manifest resource and returns its raw
        /// bytes. It throws InvalidOperationException when the resource is absent. The resource is
        /// read again on every call, both when opening a TLS connection and during certificate
        /// validation.
        /// </summary>
        public static byte[] GetEmbeddedCertificate()
        {

           using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("ECRT1000.sslcert.pem"))
            {
                if (stream == null)
                    throw new InvalidOperationException("Resource not found");

                byte[] rawData = new byte[stream.Length];
                stream.Read(rawData, 0, rawData.Length);
                return rawData;
            }
        }

        /// <summary>
        /// Opens a new connection for each exchange, sends hexMessage whole, reads a
        /// length-prefixed reply into hexResponse and closes. "SSL" selects TLS 1.2; any other
        /// connection type, "TCP" included, uses a plain socket. Returns the byte count read,
        /// including the two-byte prefix, or -1 if anything throws. Exceptions are only logged at
        /// debug level.
        /// </summary>
        private int StartClient(string szHostIP, int inPortNum, string szConType, int inMsgLen, byte[] hexMessage, byte[] hexResponse)
        {
            int bytes = -1;
            try
            {
                if (szConType == "SSL")
                {
                    var client = new TcpClient(szHostIP, inPortNum);
                    var networkStream = client.GetStream();

                    byte[] hexCert = GetEmbeddedCertificate();
                    X509Certificate cert = new X509Certificate2(hexCert);
                    ECRLogger.logDebug("StartClient", "Certificate created");

                    X509CertificateCollection pemCertificateCollection = new X509CertificateCollection();
                    pemCertificateCollection.Add(cert);

                    // Host certificates go through CertificateValidationCallback, which can accept
                    // some that the platform's default checks reject.
                    var sslStream = new SslStream(networkStream, false, new RemoteCertificateValidationCallback(CertificateValidationCallback));
                    // "pos" is the name the host certificate is checked against, the embedded
                    // certificate is offered as the client certificate set, and revocation is not
                    // checked, as the final false argument says.
                    sslStream.AuthenticateAsClient("pos", pemCertificateCollection, SslProtocols.Tls12, false);
                    sslStream.Write(hexMessage, 0, hexMessage.Length);
                    ECRLogger.logDebug("StartClient SSL", String.Format("Sent: {0}", hexMessage.Length));

                    // The reply starts with its two-byte length and may come in several pieces.
                    int got = 0, read;
                    // For example, a reply starting 0x00 0x40 declares 64 bytes, so reading goes
                    // on until 66 bytes are held or a read returns 0 at end of stream.
                    while ((got < 2 || got < 2 + (hexResponse[0] << 8 | hexResponse[1]))
                           && (read = sslStream.Read(hexResponse, got, hexResponse.Length - got)) > 0)
                        got += read;
                    bytes = got;

                    ECRLogger.logDebug("StartClient SSL", String.Format("Received: {0}", bytes));
                    // The stream and client are closed after every exchange, so no connection is
                    // reused between relays.
                    networkStream.Close();
                    client.Close();
                }
                else
                {
                    ECRLogger.logDebug("StartClient", "TCP");
                    var client = new TcpClient(szHostIP, inPortNum);
                    var networkStream = client.GetStream();
                    networkStream.Write(hexMessage, 0, hexMessage.Length);
                    ECRLogger.logDebug("StartClient TCP", String.Format("Sent: {0}", hexMessage.Length));

                    // The reply starts with its two-byte length and may come in several pieces.
                    int got = 0, read;
                    // The prefix is read big-endian, high byte first, the same order as the serial
                    // frame length.
                    while ((got < 2 || got < 2 + (hexResponse[0] << 8 | hexResponse[1]))
                           && (read = networkStream.Read(hexResponse, got, hexResponse.Length - got)) > 0)
                        got += read;
                    bytes = got;
                    ECRLogger.logDebug("StartClient TCP", String.Format("Received: {0}", bytes));


                    networkStream.Close();
                    client.Close();

                }
            }
            catch (Exception ex)
            {
                ECRLogger.logDebug("StartClient", ex.ToString());
            }
            return bytes;
        }

        /// <summary>
        /// Called by SslStream during the handshake with the result of the platform's own checks.
        /// Without errors the host is accepted at once. Otherwise the result depends on the
        /// embedded certificate, and any exception while loading or comparing leads to rejection.
        /// </summary>
        private static bool CertificateValidationCallback(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            if (sslPolicyErrors == SslPolicyErrors.None)
                return true;

            // accept the host only when it presents the embedded certificate or one validly issued
            // by it: a chain through it may lack only a trusted root
            try
            {
                var pinned = new X509Certificate2(GetEmbeddedCertificate());
                // GetCertHashString compares SHA-1 hashes as hex strings, so an exact copy of the
                // embedded certificate is accepted whatever policy errors were reported.
                if (certificate != null && certificate.GetCertHashString() == pinned.GetCertHashString())
                    return true;
                if (chain != null)
                {
                    // Any status other than UntrustedRoot, for example an expired element, rejects
                    // the chain before the thumbprint search begins.
                    foreach (X509ChainStatus status in chain.ChainStatus)
                    {
                        if (status.Status != X509ChainStatusFlags.UntrustedRoot)
                            return false;
                    }
                    // Thumbprints are also SHA-1 hashes. The embedded certificate may appear
                    // anywhere in the chain, as the leaf or as an issuer.
                    foreach (X509ChainElement element in chain.ChainElements)
                    {
                        if (element.Certificate.Thumbprint == pinned.Thumbprint)
                            return true;
                    }
                }
            }
            catch (Exception ex)
            {
                ECRLogger.logDebug("CertificateValidation", ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Polls seqNo's queue under the rxMsgs lock every millisecond until a frame is available
        /// or timeout milliseconds have passed. A missing queue is treated like an empty one and
        /// simply times out. The lock is released before each sleep so the reader thread can
        /// enqueue.
        /// </summary>
        private ECRMessage receiveQueue(byte seqNo, long timeout)
        {
            string TAG = "READ";
            ECRMessage res = null;
            long elapsed = 0;
            long start = DateTime.Now.Ticks;

            while (elapsed < timeout)
            {
                lock (rxMsgs)
                {
                    if (rxMsgs.ContainsKey(seqNo))
                    {
                        if (rxMsgs[seqNo].Count > 0)
                        {
                            res = rxMsgs[seqNo].Dequeue();
                        }
                    }
                }
                if (res == null)
                {
                    Thread.Sleep(1);
                }
                else
                {
                    break;
                }
                elapsed = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }
            if (res == null)
            {
                ECRLogger.logError(TAG, String.Format("timed out [{0}] seqNo[{1}]", timeout, seqNo));
            }
            return res;
        }

        /// <summary>
        /// Same polling as receiveQueue, but on ctrlMsgs, which holds only the ACK and NACK bytes
        /// the reader finds; logs and returns null on timeout.
        /// </summary>
        private ECRMessage receiveCtrlMsg(long timeout)
        {
            string TAG = "CTRL";
            ECRMessage res = null;
            long elapsed = 0;
            long start = DateTime.Now.Ticks;

            while (elapsed < timeout)
            {
                lock (ctrlMsgs)
                {
                    if (ctrlMsgs.Count > 0)
                    {
                        res = ctrlMsgs.Dequeue();
                    }
                }
                if (res == null)
                {
                    Thread.Sleep(1);
                }
                else
                {
                    break;
                }
                elapsed = (DateTime.Now.Ticks - start) / TimeSpan.TicksPerMillisecond;
            }
            if (res == null)
            {
                ECRLogger.logError(TAG, String.Format("timed out [{0}]", timeout));
            }
            return res;
        }

        /// <summary>
        /// Payment under COMM_PAYMENT with the amount, plus vendor id, account, reference and
        /// merchant index, each omitted when null. This method has no try/catch, so exceptions from
        /// encoding, the port or the relay reach the caller. A timed-out receive returns null
        /// directly.
        /// </summary>
        public Dictionary<ECRField, object> Payment(double totalAmount, string szVendorId, string szAccount, string ecrRefNo, string merchantIndex = "0")
        {
            string TAG = "Payment";

            IncSeqNo();
            byte seqNo = comSeqNo;
            var cmd = new ECRCommand(ECRFunction.COMM_PAYMENT);
            cmd.addField(ECRField.TransAmount, totalAmount);
       
            if (ecrRefNo != null)
            {
                cmd.addField(ECRField.ECRRefNo, ecrRefNo);
            }
            if (szVendorId != null)
            {
                cmd.addField(ECRField.VendorId, szVendorId);
            }
            if (szAccount != null)
            {
                cmd.addField(ECRField.Account, szAccount);
                ECRLogger.logError("szAccount", szAccount);
            }
            if (merchantIndex != null)
            {
                cmd.addField(ECRField.MerchantIndex, merchantIndex);
            }
            var msg = cmd.encode();

            if (sendMsg(seqNo, msg) == false)
            {
                ECRLogger.logError(TAG, "failed");
                return null;
            }
            ECRMessage res;
            while (true)
            {
                res = receiveMsg(seqNo, MSG_TIMEOUT);
                if (res == null) return null;
                if (res.comFunctionID == (byte)ECRFunction.COMM_ISO8583)
                {

                    bool ret = isoSendReceive((byte)res.comSeqNo, ref res);
                    if (!ret) return null;
                }
                else
                {
                    break;
                }
            }

            lock (rxMsgs)
            {
                if (rxMsgs.ContainsKey(seqNo))
                {
                    ECRLogger.logDebug(TAG, String.Format("Removing queue with seqNo=[{0}]", seqNo));
                    rxMsgs.Remove(seqNo);
                }
            }
            return res.fields;
        }

        private bool sendPing()
        {
            string TAG = "sendPing()";

            IncSeqNo();
            byte seqNo = comSeqNo;
            var cmd = new ECRCommand(ECRFunction.COMM_PINGPONG);
            cmd.addField(ECRField.PPPing, "0000");
            var msg = cmd.encode();

            if (sendMsg(seqNo, msg) == false)
            {
                ECRLogger.logError(TAG, "failed");
                return false;
            }

            var res = receiveMsg(seqNo, MSG_TIMEOUT);
            if (res == null) return false;
            foreach (ECRField key in res.fields.Keys)
            {
                ECRLogger.logDebug(TAG, key.ToString() + " = " + res.fields[key].ToString());
            }
            return true;
        }

        private ECRMessage sendPong()
        {
            string TAG = "sendPong()";

            IncSeqNo();
            byte seqNo = comSeqNo;
            var cmd = new ECRCommand(ECRFunction.COMM_PINGPONG);
            cmd.addField(ECRField.PPPing, "0000");
            var msg = cmd.encode();

            if (sendMsg(seqNo, msg) == false)
            {
                ECRLogger.logError(TAG, "failed");
                return null;
            }

            return receiveMsg(seqNo, MSG_TIMEOUT);
        }

        /// <summary>
        /// Writes a single ACK byte from the reader thread once a complete frame has been parsed,
        /// whether or not a queue accepted it.
        /// </summary>
        private void backThreadSendACK()
        {
            port.Write(new byte[] { ACK }, 0, 1);
            ECRLogger.logDebug("WRITE", "ACK sent");
        }

        private void backThreadSendNACK()
        {
            port.Write(new byte[] { NACK }, 0, 1);
            ECRLogger.logError("WRITE", "NACK sent");
        }

        /// <summary>
        /// Parses incoming bytes with a small state machine. type, len, seqNo and buff start at -1
        /// or null and are filled in that order, at most one stage per pass; then the closing byte
        /// completes the frame. These variables persist across passes, so a frame may arrive in
        /// pieces, and each stage waits until enough bytes are buffered. All state is reset after
        /// each delivered frame.
        /// </summary>
        private void backThreadPortRead()
        {
            string TAG = "READ";

            int type = -1;
            int len = -1;
            int seqNo = -1;
            int lrc = -1;
            byte[] buff = null;

            while (readThreadContinue)
            {
                // Before Connect or after the port closes, the thread idles instead of exiting;
                // only readThreadContinue stops it.
                if (port == null || port.IsOpen == false)
                {
                    Thread.Sleep(1);
                    continue;
                }

                if (port.BytesToRead == 0)
                {
                    Thread.Sleep(1);
                    continue;
                }

                if (type == -1)
                {
                    //Header byte
                    type = port.ReadByte();
                    // A lone ACK or NACK byte is a complete message. It goes to ctrlMsgs, and
                    // parsing goes back to expecting a header.
                    if ((type == ACK) || (type == NACK))
                    {
                        ECRLogger.logWarning(TAG, (type == ACK ? "ACK received" : "NACK received"));
                        lock (ctrlMsgs)
                        {
                            ctrlMsgs.Enqueue(new ECRMessage((byte)type));
                        }
                        type = -1;
                    }
                    else if (type == SOH)
                    {
                        // SOH stays in type, so the next pass reads the length.
                        ECRLogger.logWarning(TAG, "SOH Received");
                    }
                    else
                    {
                        // Any other first byte discards everything buffered, and parsing starts
                        // again from the next byte that arrives.
                        ECRLogger.logError(TAG, "protocol error, invalid header byte: " + type);
                        port.DiscardInBuffer();
                        type = -1;
                        continue;
                    }
                }
                else
                if (len == -1)
                {
                    //Length bytes
                    if (port.BytesToRead < 2)
                    {
                        Thread.Sleep(1);
                        continue;
                    }
                    len = port.ReadByte();
                    len = (len << 8) | port.ReadByte();
                }
                else if (seqNo == -1)
                {
                    //Sequence byte
                    seqNo = port.ReadByte();
                }
                else if (buff == null)
                {
                    //Message data
                    if (port.BytesToRead < len)
                    {
                        Thread.Sleep(1);
                        continue;
                    }
                    buff = new byte[len - 1];
                    port.Read(buff, 0, buff.Length);
                }
                else
                {
                    //lrc byte
                    if (lrc == -1)
                    {
                        lrc = port.ReadByte();
                    }

                    ECRLogger.logWarning(TAG, String.Format("HexData [{0}]", ECRHelper.bytesToHex(buff)));

                    lock (rxMsgs)
                    {
                        // The stored type is the header byte, SOH for framed messages. A frame
                        // whose number has no queue is logged and discarded.
                        if (rxMsgs.ContainsKey((byte)seqNo))
                            rxMsgs[(byte)seqNo].Enqueue(new ECRMessage((byte)type, (byte)seqNo, buff));
                        else
                            ECRLogger.logError(TAG, String.Format("Queue with sequence number [{0}] not exist!", seqNo));
                    }

                    backThreadSendACK();

                    //clear values
                    type = -1;
                    len = -1;
                    seqNo = -1;
                    lrc = -1;
                    buff = null;
                }
            }
        }
        /// <summary>
        /// Sends QR data under EDC_FUNC_QRCODE with all five inputs optional. It waits once for a
        /// reply, with no relay loop and no try/catch. The reply queue stays in rxMsgs until
        /// sendMsg replaces it when this sequence number comes round again. Returns null on send
        /// failure or timeout.
        /// </summary>
        public Dictionary<ECRField, object> QRCode(string szJSon, string Mobile, string EncryptedPan, string szRRN, string ecrRefNo)
        {
            string TAG = "SendJSon()";
            
            IncSeqNo();
            byte seqNo = comSeqNo;
            var cmd = new ECRCommand(ECRFunction.EDC_FUNC_QRCODE);
            if (szJSon != null)
            {
                cmd.addField(ECRField.QRCode, szJSon);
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
            var msg = cmd.encode();
            ECRMessage res;
            if (sendMsg(seqNo, msg) == false)
            {
                ECRLogger.logError(TAG, "failed");
                return null;
            }


            res = receiveMsg(seqNo, MSG_TIMEOUT);

            return res?.fields;
        }

        /// <summary>
        /// Same fields and flow as QRCode, sent under EDC_FUNC_TAXITO with szJSon carried in the
        /// QRCode field.
        /// </summary>
        public Dictionary<ECRField, object> VATMobile(string szJSon, string Mobile, string EncryptedPan, string szRRN, string ecrRefNo)
        {
            string TAG = "VATMobile()";

            IncSeqNo();
            byte seqNo = comSeqNo;
            var cmd = new ECRCommand(ECRFunction.EDC_FUNC_TAXITO);
            if (szJSon != null)
            {
                cmd.addField(ECRField.QRCode, szJSon);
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
            var msg = cmd.encode();
            ECRMessage res;
            if (sendMsg(seqNo, msg) == false)
            {
                ECRLogger.logError(TAG, "failed");
                return null;
            }


            res = receiveMsg(seqNo, MSG_TIMEOUT);

            return res?.fields;
        }
    }
}
