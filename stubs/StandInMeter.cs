// Stand-in meters (a device stand-in) behind the Windows Runtime stand-in: each answers the PCLink
// command frames [0x51, opcode, 4 data bytes, 0xA3, checksum] from its own state, read from the
// plain text meters file that the environment variable BLE_STANDIN_METERS names
// (stubs/sample-meters.txt shows its form).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using Windows.Devices.Bluetooth;

namespace StandIn
{
    /// <summary>
    /// The meters in range: those of the meters file, loaded again when the variable names
    /// another file.
    /// </summary>
    internal static class StandInRadio
    {
        private static readonly object sync = new object();
        private static string loadedPath;
        private static List<StandInMeter> meters = new List<StandInMeter>();

        internal static List<StandInMeter> Advertising()
        {
            lock (sync)
            {
                string path = Environment.GetEnvironmentVariable("BLE_STANDIN_METERS");
                if (path != loadedPath)
                {
                    meters = string.IsNullOrEmpty(path) ? new List<StandInMeter>() : StandInMeter.Load(path);
                    loadedPath = path;
                }
                return meters.Where(m => m.Advertising).ToList();
            }
        }

        internal static StandInMeter Find(ulong address)
        {
            return Advertising().FirstOrDefault(m => m.Address == address);
        }
    }

    /// <summary>
    /// One meter. Replies end [0xA5, checksum]; a command with a bad checksum, or one the meter
    /// keeps silent on, gets none. While 0x47 has bit 1 (0x02) of its control byte set, the meter
    /// pushes its live readings as 0x4A frames [SpO2, 0x30 or 0x10 when the finger is off, pulse];
    /// with bit 5 (0x20) it pushes two wave samples at a time, IR as 0x4B and R as 0x4C frames.
    /// </summary>
    internal class StandInMeter
    {
        internal string Name;
        internal ulong Address;
        private string type = "";
        private string project = "0000";
        private char subModel = 'A';
        private int users = 1, currentUser = 1;
        private TimeSpan clockOffset;
        private byte[] serial = new byte[8];
        private DateTime firmwareDate = new DateTime(2000, 1, 1);
        private byte maskRev, firmwareRev;
        private readonly Dictionary<int, List<byte[]>> records = new Dictionary<int, List<byte[]>>();
        private readonly Dictionary<int, byte[]> ranges = new Dictionary<int, byte[]>();
        private readonly Dictionary<int, byte[]> warnings = new Dictionary<int, byte[]>();
        private byte[] flags = new byte[4];
        private readonly List<int[]> live = new List<int[]>();
        private readonly List<int[]> wave = new List<int[]>();
        private readonly List<byte> silent = new List<byte>();

        private bool poweredOn = true;
        private BluetoothLEDevice link;
        private Timer pushTimer;
        private byte pushing;
        private int liveIndex, waveIndex;

        internal bool Advertising
        {
            get { lock (this) return poweredOn && link == null; }
        }

        internal static List<StandInMeter> Load(string path)
        {
            List<StandInMeter> meters = new List<StandInMeter>();
            StandInMeter m = null;
            foreach (string text in File.ReadAllLines(path))
            {
                string line = text.Split('#')[0];
                int eq = line.IndexOf('=');
                if (eq < 0)
                    continue;
                string key = line.Substring(0, eq).Trim().ToLowerInvariant();
                string[] v = line.Substring(eq + 1).Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                switch (key)
                {
                    case "meter": m = new StandInMeter { Name = line.Substring(eq + 1).Trim() }; meters.Add(m); break;
                    case "mac": m.Address = Convert.ToUInt64(v[0], 16); break;
                    case "type": m.type = v[0]; break;
                    case "project": m.project = v[0]; if (v.Length > 1) m.subModel = v[1][0]; break;
                    case "users": m.users = int.Parse(v[0]); if (v.Length > 1) m.currentUser = int.Parse(v[1]); break;
                    case "clock": m.clockOffset = DateTime.Parse(v[0] + " " + v[1], CultureInfo.InvariantCulture) - DateTime.Now; break;
                    case "serial": m.serial = Hex(v[0]); break;
                    case "firmware": m.firmwareDate = DateTime.Parse(v[0], CultureInfo.InvariantCulture); m.maskRev = byte.Parse(v[1]); m.firmwareRev = byte.Parse(v[2]); break;
                    case "record": m.Records(int.Parse(v[0])).Add(Hex(string.Concat(v.Skip(1)))); break;
                    case "range": m.ranges[int.Parse(v[0])] = new[] { byte.Parse(v[1]), byte.Parse(v[2]) }; break;
                    case "warning": m.warnings[int.Parse(v[0])] = new[] { byte.Parse(v[1]), byte.Parse(v[2]) }; break;
                    case "flag": m.flags = Hex(v[0]); break;
                    case "live": m.live.Add(new[] { int.Parse(v[0]), int.Parse(v[1]) }); break;
                    case "wave": m.wave.Add(new[] { int.Parse(v[0]), int.Parse(v[1]) }); break;
                    case "silent": m.silent.AddRange(v.Select(b => Convert.ToByte(b, 16))); break;
                }
            }
            return meters;
        }

        private static byte[] Hex(string hex)
        {
            return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
        }

        private List<byte[]> Records(int slot)
        {
            if (!records.ContainsKey(slot))
                records[slot] = new List<byte[]>();
            return records[slot];
        }

        internal bool Link(BluetoothLEDevice device)
        {
            lock (this)
            {
                if (!poweredOn || link != null)
                    return false;
                link = device;
                pushTimer = new Timer(Push, null, 100, 100);
                return true;
            }
        }

        internal void Unlink(BluetoothLEDevice device)
        {
            lock (this)
            {
                if (link != device)
                    return;
                link = null;
                pushing = 0;
                pushTimer.Dispose();
            }
        }

        /// <summary>
        /// Answers one command frame written by the linked device.
        /// </summary>
        internal void Handle(byte[] cmd)
        {
            byte[] r;
            BluetoothLEDevice device;
            lock (this)
            {
                device = link;
                if (cmd.Length != 8 || cmd[0] != 0x51 || cmd[7] != Sum(cmd) || silent.Contains(cmd[1]))
                    return;
                // Commands that set a value are answered with their own data bytes.
                r = new byte[] { 0x51, cmd[1], cmd[2], cmd[3], cmd[4], cmd[5], 0xA5, 0 };
                int slot = cmd[2] == 0 ? currentUser : cmd[2];
                switch (cmd[1])
                {
                    case 0x21: Array.Copy(flags, 0, r, 2, 4); break;
                    case 0x31: Array.Copy(cmd, 2, flags, 0, 4); break;
                    // Legacy identification: the project number as a 16-bit value in bytes 4-5.
                    case 0x22: int legacyNo = int.Parse(project); r[4] = (byte)legacyNo; r[5] = (byte)(legacyNo >> 8); break;
                    case 0x23: DateTime now = DateTime.Now + clockOffset; PackDate(r, now); r[4] = (byte)now.Minute; r[5] = (byte)now.Hour; break;
                    case 0x33: clockOffset = Unpack(cmd[2], cmd[3]).AddHours(cmd[5]).AddMinutes(cmd[4]) - DateTime.Now; break;
                    // The project number's four hex digits, high pair in byte 3, then the
                    // sub-model letter from 'A' = 1 and the user count.
                    case 0x24: r[2] = Hex(project.Substring(2, 2))[0]; r[3] = Hex(project.Substring(0, 2))[0]; r[4] = (byte)(subModel - 64); r[5] = (byte)users; break;
                    case 0x25:
                    case 0x26:
                        List<byte[]> list = Records(cmd[5] == 0 ? currentUser : cmd[5]);
                        int index = cmd[2] + cmd[3] * 256;
                        if (index >= list.Count)
                            return;
                        Array.Copy(list[index], cmd[1] == 0x25 ? 0 : 4, r, 2, 4);
                        break;
                    case 0x27:
                    case 0x28:
                        for (int i = 0; i < 4; i++)
                            r[2 + i] = serial[(cmd[1] == 0x28 ? 3 : 7) - i];
                        break;
                    case 0x29: PackDate(r, firmwareDate); r[4] = maskRev; r[5] = firmwareRev; break;
                    case 0x2B:
                        int count = Records(slot).Count;
                        // Glucose meters 4255, 4240 and 4230 sub-model D count one less than
                        // they hold (0xFFFF when empty); other 4230s what they hold; other
                        // glucose meters one more once they hold any.
                        if (type == "BG" && (project == "4255" || project == "4240" || (project == "4230" && subModel == 'D')))
                            count--;
                        else if (type == "BG" && project != "4230" && count > 0)
                            count++;
                        r[2] = (byte)count; r[3] = (byte)(count >> 8); r[4] = 0; r[5] = 0;
                        break;
                    case 0x2F:
                        // 0xA2 asks a measure range by its type in byte 3; else byte 2 names a
                        // warning range. An unset range reads 0, 0.
                        byte[] range;
                        if (!(cmd[2] == 0xA2 ? ranges : warnings).TryGetValue(cmd[2] == 0xA2 ? cmd[3] : cmd[2], out range))
                            range = new byte[2];
                        r[4] = range[0]; r[5] = range[1];
                        break;
                    case 0x3F: warnings[cmd[2]] = new[] { cmd[4], cmd[5] }; break;
                    case 0x3A: case 0xBE: case 0x50: break;
                    case 0x47: pushing = cmd[2]; break;
                    case 0x49:
                        int[] reading = live.Count == 0 ? new int[2] : live[liveIndex % live.Count];
                        r[2] = (byte)reading[0]; r[3] = (byte)(reading[0] >> 8); r[4] = 0; r[5] = (byte)reading[1];
                        break;
                    case 0x52: Records(slot).Clear(); break;
                    default: return;
                }
                r[7] = Sum(r);
            }
            device.NotifyCharacteristic.Notify(r);
            if (cmd[1] == 0x50)
            {
                lock (this)
                    poweredOn = false;
                Unlink(device);
                device.Dropped();
            }
        }

        private void Push(object state)
        {
            List<byte[]> frames = new List<byte[]>();
            BluetoothLEDevice device;
            lock (this)
            {
                device = link;
                if (device == null)
                    return;
                if ((pushing & 0x02) != 0 && live.Count > 0)
                {
                    int[] v = live[++liveIndex % live.Count];
                    frames.Add(Frame(0x4A, v[0], v[0] > 0 ? 0x30 : 0x10, v[1], 0));
                }
                if ((pushing & 0x20) != 0 && wave.Count > 0)
                {
                    int[] a = wave[waveIndex++ % wave.Count], b = wave[waveIndex++ % wave.Count];
                    frames.Add(Frame(0x4B, a[0] & 0xFF, a[0] >> 8, b[0] & 0xFF, b[0] >> 8));
                    frames.Add(Frame(0x4C, a[1] & 0xFF, a[1] >> 8, b[1] & 0xFF, b[1] >> 8));
                }
            }
            foreach (byte[] frame in frames)
                device.NotifyCharacteristic.Notify(frame);
        }

        private static byte[] Frame(byte opcode, int b2, int b3, int b4, int b5)
        {
            byte[] frame = { 0x51, opcode, (byte)b2, (byte)b3, (byte)b4, (byte)b5, 0xA5, 0 };
            frame[7] = Sum(frame);
            return frame;
        }

        private static byte Sum(byte[] frame)
        {
            return (byte)frame.Take(7).Sum(b => (int)b);
        }

        // Dates go in two bytes: day in bits 0-4, month over bits 5-7 and the next byte's bit 0,
        // then the year from 2000 in bits 1-7.
        private static void PackDate(byte[] r, DateTime date)
        {
            r[2] = (byte)(date.Day + ((date.Month & 7) << 5));
            r[3] = (byte)(((date.Year - 2000) << 1) + (date.Month >> 3));
        }

        private static DateTime Unpack(byte lo, byte hi)
        {
            return new DateTime((hi >> 1) + 2000, (lo >> 5) + ((hi & 1) << 3), lo & 0x1F);
        }
    }
}
