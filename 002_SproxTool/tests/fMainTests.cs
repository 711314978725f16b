/*
 * Runs the main form against a reader that is a plain text file, with a fresh temp file for each
 * test, and checks the log text and button states. Tests fire private event handlers by reflection
 * instead of clicking. They advance polling by calling the timer handler directly, so no message
 * loop or real timer runs. The reader library keeps its state in static fields, which is why the
 * assembly turns off parallel tests.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SproxTool
{
    // Each test drives the real form on a reader file of its own, through its buttons' handlers and its timer's.
    public sealed class fMainTests : IDisposable
    {
        /// <summary>
        /// A random temp name keeps each test's reader apart. The file does not exist until
        /// PutOnReader writes it, so the reader starts unplugged.
        /// </summary>
        readonly string reader = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        readonly fMain form;

        public fMainTests()
        {
            // This is set before the form is built, so any open reads this test's file.
            Environment.SetEnvironmentVariable("SPROX_READER", reader);
            form = new fMain();
            form.Show();
        }

        public void Dispose()
        {
            form.Close();
            form.Dispose();
            // Deleting a file that is already gone, as happens after the polling test, does not
            // throw.
            File.Delete(reader);
        }

        // Plugs the reader in with these cards in its field.
        void PutOnReader(params string[] cards)
        {
            // This rewrites the whole file, so cards from an earlier call leave the field; the
            // firmware and id lines feed the Infos log.
            File.WriteAllLines(reader, new[] { "firmware test 1.0", "id 0102030405 A1B2C3D4" });
            File.AppendAllLines(reader, cards);
        }

        /// <summary>
        /// The handler gets a null sender; a misspelled name makes GetMethod return null and the
        /// call throw.
        /// </summary>
        void Call(string handler) => typeof(fMain).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, EventArgs.Empty });

        T Get<T>(string field) => (T)typeof(fMain).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);

        string Log => Get<TextBox>("mDialog").Text;

        void OpenPolling()
        {
            PutOnReader();
            Call("btnOpenClose_Click");
            Get<CheckBox>("cbPolling").Checked = true;
        }

        [Fact]
        public void OpenAndCloseTheReader()
        {
            // No file exists yet, so opening fails and the button keeps its Open caption.
            Call("btnOpenClose_Click");
            Assert.Equal("Opening...\r\nNo reader found\r\n", Log);
            Assert.Equal("Open", Get<Button>("btnOpenClose").Text);
            PutOnReader();
            Call("btnOpenClose_Click");
            Assert.EndsWith("\r\nOpening...\r\nOpened\r\n", Log);
            Assert.Equal("Close", Get<Button>("btnOpenClose").Text);
            Assert.True(Get<Button>("btnPauseResume").Enabled);
            Call("btnOpenClose_Click");
            Assert.EndsWith("\r\nOpened\r\nClosed\r\n", Log);
            Assert.Equal("Open", Get<Button>("btnOpenClose").Text);
            Assert.False(Get<Button>("btnPauseResume").Enabled);
        }

        [Fact]
        public void CardPutOnWhilePausedIsLoggedOnResume()
        {
            OpenPolling();
            Call("btnPauseResume_Click");
            Assert.Equal("Resume", Get<Button>("btnPauseResume").Text);
            // A type A card with UID A1B2C3D4, ATQA bytes 04 00 and SAK 08.
            PutOnReader("1 A1B2C3D4 0400 08");
            Call("tmrWork_Tick");
            Assert.EndsWith("\r\nPausing...\r\n", Log);
            Call("btnPauseResume_Click");
            Assert.Equal("Pause", Get<Button>("btnPauseResume").Text);
            Call("tmrWork_Tick");
            // The expected log shows the ATQA bytes reversed as 0004.
            Assert.EndsWith("\r\nPausing...\r\nResuming...\r\nType A card :\r\nA1B2C3D4 0004 08\r\n", Log);
        }

        [Fact]
        public void InfosShowsTheReaderOnlyWhileOpenAndNotPaused()
        {
            string library = "Library :\r\n" + SpringProxAPI.SPROX.GetLibrary() + "\r\n \r\n";
            Call("btnInfos_Click");
            Assert.Equal(library, Log);
            OpenPolling();
            Call("btnClear_Click");
            Call("btnInfos_Click");
            Assert.Equal(library + "Comm. device :\r\n" + reader + "\r\n \r\nFirmware :\r\ntest 1.0\r\n \r\nID :\r\n0102030405 A1B2C3D4\r\n", Log);
            Call("btnPauseResume_Click");
            Call("btnClear_Click");
            Call("btnInfos_Click");
            Assert.Equal(library, Log);
        }

        [Fact]
        public void ClearEmptiesTheLog()
        {
            Call("btnInfos_Click");
            Call("btnClear_Click");
            Assert.Equal("", Log);
        }

        [Fact]
        public void PollingLogsEachCardOnceWhileItStays()
        {
            OpenPolling();
            PutOnReader("1 A1B2C3D4 0400 08", "2 1122334455667788007085");
            Call("btnClear_Click");
            Call("tmrWork_Tick");
            Call("tmrWork_Tick");
            // The second tick adds nothing, because each card stays in the field and is logged
            // once.
            Assert.Equal("Type B card :\r\n1122334455667788007085\r\nType A card :\r\nA1B2C3D4 0004 08\r\n", Log);

            Get<CheckBox>("cbTCL").Checked = true;
            // SAK 0x20 makes the A card T=CL, and the B card's ATQB byte at index 9, 0x71, has its
            // low bit set, so it is T=CL too; the log then adds the ATS and T=CL OK.
            PutOnReader("1 04C1D2E3 4400 20 0578807002", "2 5566778899AABBCC007185 10");
            Call("btnClear_Click");
            Call("tmrWork_Tick");
            Call("tmrWork_Tick");
            Assert.Equal("Type B card :\r\n5566778899AABBCC007185\r\nT=CL OK\r\nType A card :\r\n04C1D2E3 0044 20\r\nT=CL ATS :\r\n0578807002\r\n", Log);

            // With the file gone, every library call reports the reader lost, and one tick logs
            // that message twice.
            File.Delete(reader);
            Call("btnClear_Click");
            Call("tmrWork_Tick");
            Assert.Equal("The reader is lost\r\nThe reader is lost\r\n", Log);
        }
    }
}
