/*
 * Tests WormAccess directly against the driver, one drive letter per test so that the units'
 * states stay apart. Most tests start from Unit.SetUp, which resets the unit and sets it up with
 * derived credentials and the client Kasse-1. Failures are checked either through the status
 * returned by the ...2 and credential methods or through the thrown exception.
 * Assert.Throws<Exception> matches only the exact type, so it also tells the plain-Exception
 * methods apart from those that throw a WormException. TarNames reads the tar that an export
 * streams in chunks back into a list of file names.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Xunit;

namespace Lib.Tests
{
    /// <summary>
    /// WormAccess over the driver: the unit's state, setup and service, users, transactions and export.
    /// </summary>
    public class WormAccessTests
    {
        [Fact]
        public void InfoTellsTheUnitsStateAndFacts()
        {
            // This test opens the unit without Unit.SetUp, so it can check the state before setup.
            using (WormAccess worm = new WormAccess('I'))
            {
                worm.TseFactoryReset();
                Assert.False(worm.Info().IsInitialized());
                Assert.False(worm.Info().HasPassedSelftest());
                // The self test passes on a unit that is not yet set up.
                worm.TseRunSelfTest("Kasse-1");
                Assert.True(worm.Info().HasPassedSelftest());
                worm.DeriveInitialCredentials(out string puk, out string adminPin, out string timeAdminPin);
                worm.TseSetup(worm.Info().GetSerialNumBytes(), Unit.Bytes(puk), Unit.Bytes(adminPin), Unit.Bytes(timeAdminPin), "Kasse-1");
                Assert.True(worm.Info().IsInitialized());
                Assert.False(worm.Info().IsDecommisioned());
                Assert.Equal(32, worm.Info().GetSerialNumBytes().Length);
                // BitConverter.ToString gives uppercase hex pairs joined by dashes, so removing
                // the dashes gives the serial number in the form the certificate contains.
                Assert.Contains(BitConverter.ToString(worm.Info().GetSerialNumBytes()).Replace("-", ""), worm.LogMessageCertificate());
                // GetClient returns all 16 slots, and the test expects the unused ones to read
                // back as "", which leaves exactly one non-empty id.
                Assert.Equal("Kasse-1", worm.GetClient().clientIds.Single(c => c.id != "").id);
                Assert.NotEmpty(WormAccess.Version());
                Assert.NotEmpty(WormAccess.SignatureAlgorithm());
                Assert.NotEmpty(WormAccess.LogTimeFormat());
            }
        }

        [Fact]
        public void SetupAndServiceFollowTheUnitsLife()
        {
            using (WormAccess worm = Unit.SetUp('S', out string puk, out string adminPin, out string timeAdminPin))
            {
                // The lengths match DeriveInitialCredentials' fixed buffers of 6 and 5 bytes.
                Assert.Equal(6, puk.Length);
                Assert.Matches("^[0-9]{5}$", adminPin);
                // A second setup on a unit that is already set up returns a non-zero status.
                Assert.Equal(4349, worm.TseSetup(Unit.Bytes("seed"), Unit.Bytes(puk), Unit.Bytes(adminPin), Unit.Bytes(timeAdminPin), "Kasse-1"));
                // Decommissioning fails until the admin has logged in.
                Assert.Throws<Exception>(() => worm.TseDecommission());
                worm.Login(WormAccess.WormUserId.Admin, Unit.Bytes(adminPin));
                worm.TseDecommission();
                Assert.True(worm.Info().IsDecommisioned());
                Assert.Equal(4350, worm.RegisterClient2("Kasse-2"));
                // A factory reset still succeeds on a decommissioned unit and clears its
                // initialized state.
                Assert.Equal(0, worm.TseFactoryReset());
                Assert.False(worm.Info().IsInitialized());
                Assert.Equal(1, worm.TseRunSelfTest2(""));
            }
        }

        [Fact]
        public void UsersLogInAndChangeTheirSecrets()
        {
            using (WormAccess worm = Unit.SetUp('U', out string puk, out string adminPin, out string timeAdminPin))
            {
                Assert.Throws<Exception>(() => worm.Login(WormAccess.WormUserId.Admin, Unit.Bytes(timeAdminPin)));
                // TimeAdmin and Admin keep separate retry counters: this first TimeAdmin failure
                // leaves 2.
                Assert.Equal(4352, worm.Login2(WormAccess.WormUserId.TimeAdmin, Unit.Bytes(adminPin), out int remainRetries));
                Assert.Equal(2, remainRetries);
                Assert.Equal(0, worm.Login2(WormAccess.WormUserId.TimeAdmin, Unit.Bytes(timeAdminPin), out _));

                // The failed admin Login above already used one admin retry, so this second
                // failure leaves 1.
                Assert.Equal(4352, worm.ChangePin("99999", "11111", out remainRetries));
                Assert.Equal(1, remainRetries);
                Assert.Equal(0, worm.ChangePin(adminPin, "11111", out _));
                Assert.Equal(0, worm.Login2(WormAccess.WormUserId.Admin, Unit.Bytes("11111"), out _));
                Assert.Equal(4352, worm.ChangePuk("000000", "222222", out remainRetries));
                Assert.Equal(2, remainRetries);
                Assert.Equal(0, worm.ChangePuk(puk, "222222", out _));

                // The successful ChangePuk restored the PUK counter, so this failure leaves 2
                // again.
                Assert.Equal(4352, worm.AdminUnblock(puk, "33333", out remainRetries));
                Assert.Equal(2, remainRetries);
                // Both unblock calls use the same PUK counter, so it falls from 2 to 1.
                Assert.Equal(4352, worm.UnblockTimeAdmin(puk, "44444", out remainRetries));
                Assert.Equal(1, remainRetries);
                Assert.Equal(0, worm.AdminUnblock("222222", "33333", out _));
                Assert.Equal(0, worm.UnblockTimeAdmin("222222", "44444", out _));
                Assert.Equal(0, worm.Login2(WormAccess.WormUserId.Admin, Unit.Bytes("33333"), out _));
                Assert.Equal(0, worm.Login2(WormAccess.WormUserId.TimeAdmin, Unit.Bytes("44444"), out _));
            }
        }

        [Fact]
        public void TransactionsNeedARegisteredClientAndAnOpenTransaction()
        {
            // Two contexts on drive T, so transactions from both go into the same store.
            using (WormAccess worm = Unit.SetUp('T', out _, out string adminPin, out string timeAdminPin))
            using (WormAccess second = new WormAccess('T'))
            {
                byte[] data = Encoding.ASCII.GetBytes("Beleg^12.50_0.00_0.00_0.00_0.00^12.50:Bar");
                // An unregistered client cannot start a transaction.
                Assert.Equal(4113, Assert.Throws<WormException>(() => worm.TransactionStart2("Kasse-9", data, "Kassenbeleg-V1")).Status);
                Assert.Throws<Exception>(() => worm.UpdateTime(MainHelper.Now()));
                worm.Login(WormAccess.WormUserId.TimeAdmin, Unit.Bytes(timeAdminPin));
                worm.UpdateTime(MainHelper.Now());

                // Numbers follow the start order across both contexts: worm's start gets 1 and
                // second's start gets 2, and each side then goes on with its own number.
                worm.TransactionStart("Kasse-1", new byte[0], "");
                second.TransactionStart2("Kasse-1", new byte[0], "");
                worm.TransactionUpdate("Kasse-1", 1, data, "Kassenbeleg-V1");
                second.TransactionFinish2("Kasse-1", 2, data, "Kassenbeleg-V1");
                worm.TransactionUpdate2("Kasse-1", 1, data, "Kassenbeleg-V1");
                worm.TransactionFinish("Kasse-1", 1, data, "Kassenbeleg-V1");

                // After finishing, transaction 1 can no longer be updated; 3 was never started, so
                // it cannot be finished either.
                Assert.Equal(4100, Assert.Throws<WormException>(() => worm.TransactionUpdate2("Kasse-1", 1, data, "Kassenbeleg-V1")).Status);
                Assert.Equal(4100, Assert.Throws<WormException>(() => worm.TransactionFinish2("Kasse-1", 3, data, "Kassenbeleg-V1")).Status);
                Assert.Throws<Exception>(() => worm.TransactionUpdate("Kasse-1", 2, data, "Kassenbeleg-V1"));
                // One entry per successful step (two starts, two updates, two finishes), read
                // through the other context.
                Assert.Equal(6, second.exportWormStore().Count);
            }
        }

        /// <summary>
        /// The names of the files in the tar that the export hands over in chunks.
        /// </summary>
        private static List<string> TarNames(Action<WormAccess.WormExportTarCallback> export)
        {
            MemoryStream tar = new MemoryStream();
            // The callback copies each native chunk into managed memory before writing it;
            // returning 0 lets the export go on.
            export((chunk, length, data) =>
            {
                byte[] bytes = new byte[length];
                Marshal.Copy(chunk, bytes, 0, (int)length);
                tar.Write(bytes, 0, bytes.Length);
                return 0;
            });
            byte[] all = tar.ToArray();
            List<string> names = new List<string>();
            // Each tar header is 512 bytes, and a header whose first byte is zero marks the end of
            // the archive.
            for (int offset = 0; all[offset] != 0; )
            {
                // The name field is the first 100 bytes of the header, padded with NUL bytes.
                names.Add(Encoding.ASCII.GetString(all, offset, 100).TrimEnd('\0'));
                // The size is stored at byte 124 as 11 octal digits.
                long size = Convert.ToInt64(Encoding.ASCII.GetString(all, offset + 124, 11), 8);
                // Data is padded to whole 512-byte blocks: a size of 700 gives (700 + 511) / 512 *
                // 512 = 1024, so the offset moves on by 512 + 1024 = 1536.
                offset += 512 + (int)((size + 511) / 512 * 512);
            }
            return names;
        }

        [Fact]
        public void ExportHoldsOneFileATransactionStepAndFiltersByClientAndTime()
        {
            using (WormAccess worm = Unit.SetUp('X', out _, out string adminPin, out _))
            {
                // A freshly set-up unit has no entries yet.
                Assert.Empty(worm.exportWormStore());
                worm.Login(WormAccess.WormUserId.Admin, Unit.Bytes(adminPin));
                worm.RegisterClient("Kasse-2");
                worm.TransactionStart("Kasse-1", new byte[0], "");
                worm.TransactionFinish("Kasse-1", 1, Encoding.ASCII.GetBytes("Beleg"), "Kassenbeleg-V1");
                worm.TransactionStart("Kasse-2", new byte[0], "");

                List<string> names = TarNames(worm.exportTar);
                // Three files: start and finish for Kasse-1 and a start for Kasse-2, with the
                // finish second.
                Assert.Equal(3, names.Count);
                Assert.Contains("_No-1_Finish_Client-Kasse-1.log", names[1]);

                ulong now = MainHelper.Now();
                // Filtered to Kasse-1 within a minute around now, only its two steps remain; the
                // sixth underscore-separated field of each name is the step.
                Assert.Equal(new[] { "Start", "Finish" }, TarNames(cb => worm.exportTarByDate("Kasse-1", now - 60, now + 60, cb)).Select(n => n.Split('_')[5]));
                // A window wholly in the future matches no file.
                Assert.Empty(TarNames(cb => worm.exportTarByDate("Kasse-1", now + 60, now + 120, cb)));
                // A callback that returns non-zero makes the export fail with a WormException.
                Assert.Equal(10, Assert.Throws<WormException>(() => worm.exportTar((c, l, d) => 1)).Status);
            }
        }
    }
}
