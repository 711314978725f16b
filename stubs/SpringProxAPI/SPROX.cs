// Stand-in for the reader library (SpringProxAPI) and the reader device, which can't be had here.
// It holds only the members that the sample programs call. The reader plugged into this machine
// is a text file named by the environment variable SPROX_READER, read again at every call, so
// editing it puts cards on the reader and takes them off. Its lines ('#' starts a comment):
//   firmware <text>                         what ReaderGetFirmware answers
//   id <5 bytes hex> <4 bytes hex>          what ReaderGetRc500Id answers
//   1 <UID> <ATQA as sent> <SAK> [<ATS>]    an ISO 14443-A card, with its ATS where it is T=CL
//   2 <ATQB, 11 bytes> [<ATTRIB answer>]    an ISO 14443-B card: PUPI, application data, protocol info
//   <type> <serial number>                  any other card, led by its type as Find answers it
// Every call but GetLibrary and GetErrorMessage returns 0 for success or a negative error code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace SpringProxAPI
{
    public static class SPROX
    {
        const short NoCard = -1, NotTcl = -131, NoReader = -1001, ReaderLost = -1002, NotOpen = -1003, Asleep = -1004, NoId = -1005;

        static readonly Dictionary<short, string> Messages = new Dictionary<short, string> {
            { NoCard, "No card answered" }, { NotTcl, "The card is not T=CL" }, { NoReader, "No reader found" },
            { ReaderLost, "The reader is lost" }, { NotOpen, "The reader is not open" },
            { Asleep, "The reader is asleep" }, { NoId, "The reader has no id" } };

        class Card
        {
            public int Type;
            public string Line;
            public byte[][] Fields;
            // Its UID, PUPI or serial number, as Find answers it.
            public byte[] Id => Type == 2 ? Fields[0].Take(4).ToArray() : Fields[0];
            public byte[] Field(int i) => i < Fields.Length ? Fields[i] : null;
        }

        static string reader, firmware, selected;
        static bool open, asleep, rf;
        static int leds = -1;
        static byte[][] id;
        static readonly List<Card> cards = new List<Card>();
        static readonly HashSet<string> halted = new HashSet<string>();

        // Reads the reader file again, as the device answers now. A card whose line went has left
        // the field, so it is no longer halted.
        static short Load(bool mustBeAwake = true)
        {
            if (!open) return NotOpen;
            if (asleep && mustBeAwake) return Asleep;
            if (!File.Exists(reader)) return ReaderLost;
            firmware = "";
            id = null;
            cards.Clear();
            foreach (string line in File.ReadAllLines(reader)) {
                string[] words = line.Split('#')[0].Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0)
                    continue;
                if (words[0] == "firmware")
                    firmware = string.Join(" ", words.Skip(1));
                else if (words[0] == "id")
                    id = words.Skip(1).Select(Hex).ToArray();
                else
                    cards.Add(new Card { Type = int.Parse(words[0]), Line = string.Join(" ", words), Fields = words.Skip(1).Select(Hex).ToArray() });
            }
            halted.IntersectWith(cards.Select(c => c.Line));
            return 0;
        }

        static byte[] Hex(string s) => Enumerable.Range(0, s.Length / 2).Select(i => Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray();

        // The first card in the field that matches: none while the RF field is off, and a halted
        // card only when the call wakes it. The card that answers becomes the one last selected.
        static short Answer(Func<Card, bool> match, bool wake, out Card card)
        {
            short rc = Load();
            card = null;
            if (rc != 0)
                return rc;
            if (rf)
                card = cards.FirstOrDefault(c => match(c) && (wake || !halted.Contains(c.Line)));
            if (card == null)
                return NoCard;
            halted.Remove(card.Line);
            selected = card.Line;
            return 0;
        }

        static short Halt(Func<Card, bool> match)
        {
            short rc = Answer(match, false, out Card card);
            if (rc == 0)
                halted.Add(card.Line);
            return rc;
        }

        static bool Selected(Card card) => card.Line == selected;

        static Func<Card, bool> Pupi(byte[] atqb, int at) => c => c.Type == 2 && c.Id.SequenceEqual(atqb.Skip(at).Take(4));

        static bool IsTclB(Card card) => (card.Fields[0][9] & 0x01) != 0;

        static void Put(byte[] src, byte[] dst, ref byte len)
        {
            src.CopyTo(dst, 0);
            len = (byte)src.Length;
        }

        public static string GetLibrary() => "SpringProxAPI stand-in 1.0 (simulated reader)";

        public static string GetErrorMessage(short rc) => Messages.TryGetValue(rc, out string text) ? text : "Reader error " + rc;

        public static short ReaderOpen(string device)
        {
            string path = Environment.GetEnvironmentVariable("SPROX_READER");
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
                return NoReader;
            reader = path;
            open = rf = true;
            asleep = false;
            halted.Clear();
            selected = null;
            return 0;
        }

        public static short ReaderClose()
        {
            short rc = open ? (short)0 : NotOpen;
            open = false;
            return rc;
        }

        public static short ReaderActivate()
        {
            short rc = Load(false);
            if (rc == 0)
                asleep = false;
            return rc;
        }

        public static short ReaderDeactivate()
        {
            short rc = Load();
            if (rc == 0)
                asleep = true;
            return rc;
        }

        public static string ReaderGetDevice() => Load() == 0 ? reader : "";

        public static string ReaderGetFirmware() => Load() == 0 ? firmware : "";

        public static short ReaderGetRc500Id(byte[] mfidic, byte[] uid)
        {
            short rc = Load();
            if (rc == 0 && id == null)
                rc = NoId;
            if (rc == 0) {
                id[0].CopyTo(mfidic, 0);
                id[1].CopyTo(uid, 0);
            }
            return rc;
        }

        public static short ControlRF(byte mode)
        {
            short rc = Load();
            if (rc == 0) {
                rf = mode != 0;
                if (!rf)
                    halted.Clear();
            }
            return rc;
        }

        public static short ControlLed(byte red, byte green)
        {
            short rc = Load();
            if (rc == 0 && leds != red * 256 + green) {
                leds = red * 256 + green;
                Console.WriteLine("LEDs: red {0}, green {1}", red, green);
            }
            return rc;
        }

        public static short ControlBuzzer(ushort ms)
        {
            short rc = Load();
            if (rc == 0)
                Console.WriteLine("Beep ({0} ms)", ms);
            return rc;
        }

        public static short Find(ushort mode, ref ushort tagType, byte[] snr, ref byte snrLen)
        {
            short rc = Answer(c => (c.Type & mode) != 0, true, out Card card);
            if (rc == 0) {
                tagType = (ushort)card.Type;
                Put(card.Id, snr, ref snrLen);
            }
            return rc;
        }

        static short SelectA(bool wake, byte[] atq, byte[] snr, ref byte snrLen, byte[] sak)
        {
            short rc = Answer(c => c.Type == 1, wake, out Card card);
            if (rc == 0) {
                Put(card.Fields[0], snr, ref snrLen);
                card.Fields[1].CopyTo(atq, 0);
                sak[0] = card.Fields[2][0];
            }
            return rc;
        }

        public static short A_SelectIdle(byte[] atq, byte[] snr, ref byte snrLen, byte[] sak) => SelectA(false, atq, snr, ref snrLen, sak);

        public static short TclA_ActivateAny(byte[] atq, byte[] snr, ref byte snrLen, byte[] sak)
        {
            short rc = SelectA(true, atq, snr, ref snrLen, sak);
            return rc == 0 && (sak[0] & 0x20) == 0 ? NotTcl : rc;
        }

        public static short TclA_GetAts(byte cid, byte[] ats, ref byte atsLen)
        {
            short rc = Answer(Selected, false, out Card card);
            if (rc == 0 && card.Field(3) == null)
                rc = NotTcl;
            if (rc == 0)
                Put(card.Fields[3], ats, ref atsLen);
            return rc;
        }

        public static short A_Halt() => Halt(Selected);

        public static short Tcl_Deselect(byte cid) => Halt(Selected);

        public static short B_SelectIdle(byte afi, byte[] atqb)
        {
            short rc = Answer(c => c.Type == 2, false, out Card card);
            if (rc == 0)
                card.Fields[0].CopyTo(atqb, 0);
            return rc;
        }

        public static short B_Halt(byte[] atqb) => Halt(Pupi(atqb, 0));

        public static short TclB_ActivateAny(byte afi, byte[] atqb)
        {
            short rc = Answer(c => c.Type == 2, true, out Card card);
            if (rc != 0)
                return rc;
            atqb[0] = 0x50;
            card.Fields[0].CopyTo(atqb, 1);
            return IsTclB(card) ? (short)0 : NotTcl;
        }

        static short Attrib(byte[] atqb, int at, out Card card)
        {
            short rc = Answer(Pupi(atqb, at), false, out card);
            return rc == 0 && !IsTclB(card) ? NotTcl : rc;
        }

        public static short TclB_Attrib(byte[] atqb, byte cid) => Attrib(atqb, 0, out Card card);

        public static short TclB_Attrib(byte[] atqb, byte param, byte[] answer, ref byte answerLen)
        {
            short rc = Attrib(atqb, 1, out Card card);
            if (rc == 0)
                Put(card.Field(1) ?? new byte[0], answer, ref answerLen);
            return rc;
        }
    }
}
