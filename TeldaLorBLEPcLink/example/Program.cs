/*
 * Lists the BLE devices heard in a scan. When a MAC and a MeterType name are given, it connects
 * through the same BLEConnection and prints the meter's identity, firmware, serial number and
 * clock. It then sets the clock to the PC's time and prints every record, slot by slot. Glucose
 * meters also get their flags and ranges printed, and a warning range set on request; SpO2 meters
 * get a live reading and one second each of pushed values and waveforms. Records are cleared on
 * request, and the run ends with either a power-off or a disconnect.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Meter;
using TeldaLor.BLE_PcLink.Meter.Record;

/// <summary>
/// Example caller of the library: lists the meters in range; given a MAC and a MeterType, reads
/// all that meter offers.
/// Usage: Example.exe [MAC MeterType [warning Gen|AC|PC low high] [clear] [poweroff]]
/// </summary>
class Program
{
    static void Main(string[] args)
    {
        BLEConnection connection = new BLEConnection();
        // Find_BLE_Devices blocks for its two-second scan and returns each named device once, its
        // MAC as 12 upper-case hex digits, the form args[0] is expected in.
        foreach (BLEConnection.BLE_devices device in connection.Find_BLE_Devices())
            Console.WriteLine("Found: " + device.deviceName + " " + device.MAC);
        // With fewer than two arguments only the scan list is printed.
        if (args.Length < 2)
            return;

        // Enum.Parse matches args[1] case-sensitively against the MeterType names and throws on
        // any other text.
        AbstractMeter meter = MeterManager.GetConnectedMeter(connection, (MeterType)Enum.Parse(typeof(MeterType), args[1]), args[0]);
        MeterInfo info = meter.GetMeterInfo();
        FirmwareInfo firmware = meter.GetFirmwareInfo();
        Console.WriteLine("Info: " + info);
        Console.WriteLine("Firmware: " + firmware.Year + "-" + firmware.Month + "-" + firmware.Day + " mask " + firmware.MaskRev + " rev " + firmware.FirmwareRev);
        Console.WriteLine("Serial: " + meter.GetSerialNumber());
        Console.WriteLine("Clock: " + meter.GetDateTime().ToString("yyyy-MM-dd HH:mm"));
        // Reading the clock again shows what the meter stored, to the minute.
        meter.SetDateTime(DateTime.Now);
        Console.WriteLine("Clock set: " + meter.GetDateTime().ToString("yyyy-MM-dd HH:mm"));

        // Multi-user meters are read slot by slot; the cast turns slot number n into the
        // MeterUserNo whose value is n.
        if (info.UserNumber > 1)
        {
            for (int user = 1; user <= info.UserNumber; user++)
                PrintRecords("User " + user, meter.GetAllRecord((MeterUserNo)user));
        }
        else
            PrintRecords("Current user", meter.GetCurrentUserAllRecord());

        // The as cast gives null for any other meter type, so this block runs only for glucose
        // meters.
        GenBgmMeter bgMeter = meter as GenBgmMeter;
        if (bgMeter != null)
        {
            // IndexOf returns -1 when "warning" is absent, and index 0 holds the MAC, so only a
            // later position counts; the three values after it must be a BloodParameter1 name, a
            // low and a high.
            int warningAt = Array.IndexOf(args, "warning");
            if (warningAt > 0)
                Console.WriteLine("Set warning range: " + bgMeter.setWarningRange((BloodParameter1)Enum.Parse(typeof(BloodParameter1), args[warningAt + 1]), int.Parse(args[warningAt + 2]), int.Parse(args[warningAt + 3])));
            BGSystemFlag flag = new BGSystemFlag();
            if (bgMeter.readBGSystemFlag(ref flag))
                Console.WriteLine("System flag: " + flag.BGUnit + " " + flag.TimeExpression);
            // Warning ranges are read for these three types only, while measure ranges cover every
            // BloodParameter2 value.
            foreach (BloodParameter1 type in new[] { BloodParameter1.Gen, BloodParameter1.AC, BloodParameter1.PC })
            {
                int low = 0, high = 0;
                if (bgMeter.readWarningRange(type, ref low, ref high))
                    Console.WriteLine("Warning range " + type + ": " + low + "-" + high);
            }
            foreach (BloodParameter2 type in Enum.GetValues(typeof(BloodParameter2)))
            {
                int low = 0, high = 0;
                if (bgMeter.readMeasureRange(type, ref low, ref high))
                    Console.WriteLine("Measure range " + type + ": " + low + "-" + high);
            }
        }

        GenSPO2Meter spo2Meter = meter as GenSPO2Meter;
        if (spo2Meter != null)
        {
            Spo2RealTimeRecord now = spo2Meter.GetRealTimeRecord();
            Console.WriteLine("Real time: SpO2 " + now.Spo2Value + " pulse " + now.Pulse);
            // The handlers are added before monitoring is enabled, so no pushed frame arrives with
            // nobody listening.
            spo2Meter.SPO2RealtimeDataEvent += m => Console.WriteLine("Monitor: " + m.MeasureType + " SpO2 " + m.Spo2Value + " pulse " + m.Pulse);
            spo2Meter.SPO2IRWaveEvent += w => Console.WriteLine("IR wave: " + w.Wave0 + " " + w.Wave1);
            spo2Meter.SPO2RWaveEvent += w => Console.WriteLine("R wave: " + w.Wave0 + " " + w.Wave1);
            Console.WriteLine("Monitoring: " + spo2Meter.SPO2Monitoring(GenSPO2Meter.Monitor.Enable));
            // Each stream runs for one second before it is switched off.
            Thread.Sleep(1000);
            spo2Meter.SPO2Monitoring(GenSPO2Meter.Monitor.Disable);
            Console.WriteLine("Waveform: " + spo2Meter.SPO2displayWaveform(GenSPO2Meter.Waveform.Enable));
            Thread.Sleep(1000);
            spo2Meter.SPO2displayWaveform(GenSPO2Meter.Waveform.Disable);
        }

        if (args.Contains("clear"))
        {
            // ClearAllRecords can throw, for example NotSupportToEndUserException on some glucose
            // models as MeterTests shows; the type name is printed and the run goes on.
            try
            {
                meter.ClearAllRecords(MeterUserNo.CurrentUser);
                Console.WriteLine("Cleared: " + meter.GetCurrentUserRecordAmount() + " records left");
            }
            catch (Exception ex)
            {
                Console.WriteLine("Clear refused: " + ex.GetType().Name);
            }
        }

        // After PowerOff the meter drops the link, so isConnect is expected to read false;
        // otherwise the link is closed here.
        if (args.Contains("poweroff"))
            Console.WriteLine("Power off: " + meter.PowerOff() + ", connected: " + connection.isConnect);
        else
            meter.Disconnect();
    }

    /// <summary>
    /// Prints the count, then each record's ToString indented on its own line.
    /// </summary>
    static void PrintRecords(string user, List<AbstractRecord> records)
    {
        Console.WriteLine(user + ": " + records.Count + " records");
        foreach (AbstractRecord record in records)
            Console.WriteLine("  " + record);
    }
}
