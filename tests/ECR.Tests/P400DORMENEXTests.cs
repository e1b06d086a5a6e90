/*
 * Runs the shared library tests against P400DORMENEX, whose terminal relays to a bank host, and
 * adds P400-only commands and TCP and TLS host links. One BankHost, declining amounts over 100,
 * serves every test in the class, while each test still gets its own terminal from the base
 * constructor.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace ECR.Tests
{
    /// <summary>
    /// The bank-host stand-in, declining amounts over 100, shared by the tests of one class.
    /// </summary>
    public sealed class BankHost : IDisposable
    {
        /// <summary>
        /// Field initialisers run before the constructor body, so both ports are chosen before the
        /// host starts on them.
        /// </summary>
        public readonly int Port = StandIn.FreePort(), TlsPort = StandIn.FreePort();
        readonly StandIn host;

        public BankHost()
        {
            host = StandIn.BankHost(Port, TlsPort, "--limit 100");
        }

        public void Dispose()
        {
            host.Dispose();
        }
    }

    /// <summary>
    /// The P400 terminal relays host-bound commands through the library to the bank host.
    /// </summary>
    public class P400DORMENEXTests : LibraryTests, IClassFixture<BankHost>
    {
        readonly BankHost host;

        /// <summary>
        /// Every terminal started with the class options points at the shared host's plain port;
        /// this.host is set only after the base constructor has connected.
        /// </summary>
        public P400DORMENEXTests(BankHost host) : base("--p400 --host-port " + host.Port)
        {
            this.host = host;
        }

        protected override dynamic NewLib() { return new P400DORMENEX.ECRLib(); }

        [Fact]
        public void UMoneyIsApproved()
        {
            Approved(ecr.UMoney(7.5, "R1", "1"), 7.5);
            // UMoneySettle is expected to report the 7.5 that UMoney just took.
            Approved(ecr.UMoneySettle("01", "R2"), 7.5);
        }

        [Fact]
        public void TerminalAdministrationOfTheP400()
        {
            Approved(ecr.Sale(10.0, "R1"), 10);
            // The first trace number is six BCD digits, decoded back to text.
            Assert.Equal("000001", ecr.LastTransaction("R2")[Field("TraceNumber")]);
            foreach (dynamic reply in new[] { ecr.EwkDownload("01", "R3"), ecr.KeyDownload("01", "R4"), ecr.HSMDownload("01", "R5"), ecr.Abort() })
            {
                Assert.Equal("00", reply[Field("RespCode")]);
            }
            Assert.Equal("[401234]", ecr.CardAcquisition("[401234]", "R6")[Field("BinList")]);
        }

        [Fact]
        public void ACashBackGoesToTheMerchantAsked()
        {
            Assert.Equal("2", ecr.CashBack(30.0, 10.0, "R1", "2")[Field("MerchantIndex")]);
        }

        [Fact]
        public void AReplyRightAfterTheAckIsTaken()
        {
            // --pause 0 makes the reply follow the acknowledgement with no gap.
            Approved(SaleOn("--p400 --pause 0 --host-port " + host.Port, 10.0, 5), 10);
        }

        [Fact]
        public void TheBankHostAnswersOverTcpAndTls()
        {
            // The shared host declines 150 with "51" over the plain port; the terminal started
            // below uses SSL towards the TLS port.
            Assert.Equal("51", ecr.Sale(150.0, "R1")[Field("RespCode")]);
            using (var tls = StandIn.Terminal("--p400 --ddtd SSL --host-port " + host.TlsPort))
            {
                var lib = new P400DORMENEX.ECRLib();
                Assert.True(lib.Connect(tls.Path));
                var approved = lib.Sale(10, "R2");
                var declined = lib.Sale(150, "R3");
                lib.Disconnect();
                Assert.Equal("00", approved[P400DORMENEX.ECRField.RespCode]);
                Assert.Equal(6, ((string)approved[P400DORMENEX.ECRField.AuthCode]).Length);
                Assert.Equal("51", declined[P400DORMENEX.ECRField.RespCode]);
            }
        }

        [Fact]
        public void AHostWithoutThePinnedCertificateIsNotAnswered()
        {
            string dir = Path.Combine(Path.GetTempPath(), "ecr-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // A new self-signed certificate and unencrypted key, valid for one day, so the host
            // presents a certificate made only for this run.
            Process.Start("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=pos -keyout " + dir + "/k.pem -out " + dir + "/c.pem").WaitForExit();
            int port = StandIn.FreePort(), tlsPort = StandIn.FreePort();
            using (StandIn.BankHost(port, tlsPort, "--cert " + dir + "/c.pem --key " + dir + "/k.pem"))
            using (var tls = StandIn.Terminal("--p400 --ddtd SSL --host-timeout 2 --host-port " + tlsPort))
            {
                var lib = new P400DORMENEX.ECRLib();
                Assert.True(lib.Connect(tls.Path));
                var reply = lib.Sale(10, "R1");
                lib.Disconnect();
                // The test expects a reply that carries "91", not a null reply, from a terminal
                // whose host timeout is 2 s.
                Assert.Equal("91", reply[P400DORMENEX.ECRField.RespCode]);
            }
            Directory.Delete(dir, true);
        }
    }
}
