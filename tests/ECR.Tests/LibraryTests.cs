/*
 * Runs the same payment, administration, line-fault and helper tests against each library's
 * ECRLib, reached through dynamic calls so that one test body fits three unrelated types. xUnit
 * builds a fresh instance per test, so each test gets its own StandIn terminal and connection, and
 * Dispose closes both. Tests that need other terminal behaviour start a second terminal through
 * SaleOn or a using block of their own. A subclass only supplies NewLib and its terminal options.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace ECR.Tests
{
    /// <summary>
    /// The jobs that the three libraries share, run through each library's own ECRLib against the
    /// terminal stand-in. A subclass names the library and how its terminal is started.
    /// </summary>
    public abstract class LibraryTests : IDisposable
    {
        protected readonly StandIn terminal;
        /// <summary>
        /// dynamic because the three ECRLib types share method names but no common type; a misspelt
        /// call fails only when the test runs.
        /// </summary>
        protected readonly dynamic ecr;
        readonly string options;

        protected LibraryTests(string options = "")
        {
            this.options = options;
            terminal = StandIn.Terminal(options);
            // NewLib runs from this base constructor before the subclass constructor body, so an
            // override must not use the subclass's own fields.
            ecr = NewLib();
            Assert.True(ecr.Connect(terminal.Path));
        }

        protected abstract dynamic NewLib();

        /// <summary>The library's own type of that name, beside its ECRLib.</summary>
        Type LibraryType(string name)
        {
            Type lib = ((object)ecr).GetType();
            // The name is looked up in the ECRLib's own assembly and namespace; an unknown name
            // gives null, and the caller then throws.
            return lib.Assembly.GetType(lib.Namespace + "." + name);
        }

        /// <summary>The library's own ECRField of that name.</summary>
        protected dynamic Field(string name)
        {
            // Reply dictionaries are keyed by that library's own ECRField, so the key has to come
            // from the same library.
            return Enum.Parse(LibraryType("ECRField"), name);
        }

        object Helper(string method, object value)
        {
            return LibraryType("ECRHelper").GetMethod(method).Invoke(null, new[] { value });
        }

        protected void Approved(dynamic reply, double amount)
        {
            Assert.Equal("00", reply[Field("RespCode")]);
            Assert.Equal(amount, (double)reply[Field("TransAmount")]);
        }

        /// <summary>One Sale on a terminal of its own, started with these options.</summary>
        protected dynamic SaleOn(string terminalOptions, double amount, int timeOut)
        {
            using (var other = StandIn.Terminal(terminalOptions))
            {
                dynamic lib = NewLib();
                Assert.True(lib.Connect(other.Path, 19200, 8, System.IO.Ports.Parity.None, timeOut, 1));
                dynamic reply = lib.Sale(amount, "R1");
                // Disconnect runs before the using block stops the terminal, so callers assert on
                // a reply whose port is already closed.
                lib.Disconnect();
                return reply;
            }
        }

        public void Dispose()
        {
            ecr.Disconnect();
            terminal.Dispose();
        }

        [Fact]
        public void ConnectOpensThePortOnceAndDisconnectClosesIt()
        {
            Assert.True(ecr.isConnected());
            // A second Connect on an open library must fail, and Dispose later calls Disconnect
            // again on the library closed here.
            Assert.False(ecr.Connect(terminal.Path));
            ecr.Disconnect();
            Assert.False(ecr.isConnected());
            Assert.False(NewLib().Connect(terminal.Path + ".missing"));
        }

        [Fact]
        public void CardPaymentsAreApprovedForTheirAmounts()
        {
            dynamic sale = ecr.Sale(12.34, "R1");
            Approved(sale, 12.34);
            // "R1" comes back left-padded with '0' to 16 characters: 14 zeros, then R1.
            Assert.Equal("00000000000000R1", sale[Field("ECRRefNo")]);
            dynamic food = ecr.Sale(5.0, true, "R2");
            Approved(food, 5);
            Assert.Equal("F", food[Field("CardType")]);
            Approved(ecr.CashAdv(20.0, "R3"), 20);
            Approved(ecr.Refund(1.5, "R4"), 1.5);
            Approved(ecr.CashBack(30.0, 10.0, "R5"), 30);
            Approved(ecr.Deposit(40.0, "R6"), 40);
            dynamic pre = ecr.PreAuthorization(50.0, "R7");
            Approved(pre, 50);
            // Completion takes the pre-authorisation's RRN, and Void takes the first sale's trace
            // number and expects that sale's 12.34 back.
            Approved(ecr.Completion(50.0, (string)pre[Field("RRN")], "R8"), 50);
            Approved(ecr.Void((string)sale[Field("TraceNumber")], "1234", "R9"), 12.34);
            Approved(ecr.Payment(60.0, "INV1", "ACC1", "R10"), 60);
        }

        [Fact]
        public void AdministrationReportsTheBatchAndTheBalance()
        {
            Approved(ecr.Sale(10.0, "R1"), 10);
            dynamic batch = ecr.BatchTotal("01");
            // In P400DORMENEX, HostIndex is in no helper list: "01" goes out as the byte 0x01 and
            // returns as spaced hex, "01 ".
            Assert.Equal("01 ", batch[Field("HostIndex")]);
            Assert.Equal("0001", batch[Field("BatchTotal")]);
            Approved(batch, 10);
            Approved(ecr.BalanceInquiry(), 990);
            Approved(ecr.Settlement("01", "R2"), 10);
            // After Settlement the batch count is back to "0000".
            Assert.Equal("0000", ecr.BatchTotal(null)[Field("BatchTotal")]);
            Assert.Equal("00", ecr.Logon("01", "R3")[Field("RespCode")]);
            Assert.Equal("00", ecr.IDCard("R4")[Field("RespCode")]);
        }

        [Fact]
        public void MobileCallsCarryTheirJsonBothWays()
        {
            // 200 and 300 bytes take the 0x81 and 0x82 length forms, out and back.
            foreach (int size in new[] { 200, 300 })
            {
                // The JSON is exactly size characters: 7 for the opening, size minus 9 sevens, and
                // 2 for the closing.
                string json = "{\"qr\":\"" + new string('7', size - 9) + "\"}";
                dynamic qr = ecr.QRCode(json, "99112233", null, null, "R1");
                Assert.Equal("00", qr[Field("RespCode")]);
                Assert.Equal(json, qr[Field("QRCode")]);
            }
            Assert.Equal("99112233", ecr.VATMobile("{}", "99112233", null, null, "R2")[Field("Mobile")]);
        }

        [Fact]
        public void AmountsGoOutInWholeMinorUnits()
        {
            // Without rounding before the cast to long, 0.29 would go out as 28 minor units and
            // come back as 0.28.
            Approved(ecr.Sale(0.29, "R1"), 0.29);
        }

        [Fact]
        public void AnAmountOverTheLimitIsDeclined()
        {
            // The limit is added to the class's own options, so a P400 terminal still relays to
            // its host; a decline carries "51" and no AuthCode.
            dynamic reply = SaleOn(options + " --limit 100", 150.0, 60);
            Assert.Equal("51", reply[Field("RespCode")]);
            Assert.False(reply.ContainsKey(Field("AuthCode")));
        }

        [Theory]
        [InlineData("nack")]
        [InlineData("silent")]
        public void ATerminalThatRefusesOrSaysNothingGivesNull(string mode)
        {
            // These terminals get no class options, and a 2 s timeout keeps each case short.
            Assert.Null(SaleOn("--mode " + mode, 10.0, 2));
        }

        [Fact]
        public void ATerminalThatOnlyAcknowledgesGivesNull()
        {
            using (var mute = StandIn.Terminal("--mode mute"))
            {
                dynamic lib = NewLib();
                Assert.True(lib.Connect(mute.Path, 19200, 8, System.IO.Ports.Parity.None, 1, 1));
                // The finally closes the port even when an assertion fails, before the using block
                // stops the terminal.
                try
                {
                    Assert.Null(lib.Sale(10.0, "R1"));
                    Assert.Null(lib.Payment(10.0, "INV1", "ACC1", "R2"));
                    Assert.Null(lib.QRCode("{}", "99112233", null, null, "R3"));
                    Assert.Null(lib.VATMobile("{}", "99112233", null, null, "R4"));
                }
                finally
                {
                    lib.Disconnect();
                }
            }
        }

        [Fact]
        public void AStrayByteOnTheLineIsPassedOver()
        {
            Approved(SaleOn(options + " --noise", 10.0, 5), 10);
        }

        [Fact]
        public void AReplyThatComesTooLateIsNotTakenForTheNextOne()
        {
            // The terminal answers 1.5 s after each command; the library waits 1 s.
            using (var slow = StandIn.Terminal("--pause 1.5"))
            {
                dynamic lib = NewLib();
                Assert.True(lib.Connect(slow.Path, 19200, 8, System.IO.Ports.Parity.None, 1, 1));
                // The answer to R1 can arrive while R2 is waiting, so a null second result shows
                // that the late answer was not matched to R2.
                dynamic first = lib.Sale(10.0, "R1"), second = lib.Sale(20.0, "R2");
                lib.Disconnect();
                Assert.Null(first);
                Assert.Null(second);
            }
        }

        [Fact]
        public void AProgramThatNeverDisconnectsStillEnds()
        {
            Type lib = ((object)ecr).GetType();
            string script = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ecr-" + Guid.NewGuid().ToString("N") + ".cs");
            // The script constructs the library and connects but never disconnects, so the test
            // checks that the process ends on its own.
            File.WriteAllText(script, "new " + lib.FullName + "().Connect(\"" + terminal.Path + "\");");
            using (var program = Process.Start(new ProcessStartInfo("csharp", "-r:" + lib.Assembly.Location + " " + script) { UseShellExecute = false }))
            {
                // After 30 s the process is killed so that it cannot outlive the test, and the
                // script is deleted before the assertion.
                bool ended = program.WaitForExit(30000);
                if (!ended) program.Kill();
                File.Delete(script);
                Assert.True(ended);
            }
        }

        [Fact]
        public void HelperConvertsBcdAndHex()
        {
            // Goes through each library's own ECRHelper by reflection, so all three must give
            // these values.
            Assert.Equal(new byte[] { 0x12, 0x34 }, Helper("strToBcd", "1234"));
            Assert.Equal(new byte[] { 0x12, 0x3F }, Helper("strToBcd", "123"));
            Assert.Equal("123*", Helper("bcdToStr", new byte[] { 0x12, 0x3F }));
            Assert.Equal("0A FF ", Helper("bytesToHex", new byte[] { 0x0A, 0xFF }));
        }
    }

    public class ECRT1000Tests : LibraryTests
    {
        protected override dynamic NewLib() { return new ECRT1000.ECRLib(); }
    }

    public class ELVERIATests : LibraryTests
    {
        protected override dynamic NewLib() { return new ELVERIA.ECRLib(); }

        [Fact]
        public void UMoneyIsApproved()
        {
            Approved(ecr.UMoney(7.5, "R1", "1"), 7.5);
        }
    }
}
