/*
 * Runs the library end to end against meters described in a temporary text file. Meters writes the
 * file and points BLE_STANDIN_METERS at it, and Connect then gets a connected meter through
 * MeterManager. StandInMeter answers each command frame from the file's values, so each assertion
 * checks a value written in the file as the library decodes it. The cases cover scanning,
 * connecting, identification, the clock, record decoding, multi-user slots, clearing, glucose
 * settings and ratings, per-model count replies, retries on spoiled replies and SpO2 pushed data.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Exceptions;
using TeldaLor.BLE_PcLink.Meter;
using TeldaLor.BLE_PcLink.Meter.Record;
using Xunit;

// The stand-in meters come from the file that one process-wide variable names.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class MeterTests
{
    /// <summary>
    /// Every meters file gives its first meter this address; FindsMetersInRange expects it back
    /// unchanged, since it is already 12 upper-case hex digits.
    /// </summary>
    const string Mac = "D0A1000000F1";
    /// <summary>
    /// One slot-1 record that DownloadsRecords expects to read as 15 March 2024, 08:30, glucose
    /// 120. Its date bytes 6F 30 follow PackDate: day 0x6F &amp; 0x1F = 15, month 0x6F &gt;&gt; 5 =
    /// 3, year 2000 + (0x30 &gt;&gt; 1) = 2024.
    /// </summary>
    const string Glucose120 = "record = 1 6F301E0878001900\n";

    /// <summary>
    /// Writes a meters file holding one meter with the given lines and points the stand-in at it.
    /// </summary>
    static void Meters(string type, string lines)
    {
        // Each call makes a new temp file and so a new path, and StandInRadio reloads its meter
        // list only when the path changes, so no meter state carries over from an earlier test.
        string path = Path.GetTempFileName();
        // The header starts one meter; the extra lines may start another with their own "meter ="
        // line, since Load applies each later key to the latest meter.
        File.WriteAllText(path, "meter = Test " + type + "\nmac = " + Mac + "\ntype = " + type + "\n" + lines);
        Environment.SetEnvironmentVariable("BLE_STANDIN_METERS", path);
    }

    static AbstractMeter Connect(MeterType type, string lines, BLEConnection connection = null)
    {
        Meters(type.ToString(), lines);
        // Tests that inspect or tune the connection pass their own; otherwise a fresh
        // BLEConnection is made.
        return MeterManager.GetConnectedMeter(connection ?? new BLEConnection(), type, Mac);
    }

    [Fact]
    public void FindsMetersInRange()
    {
        Meters("BP", "meter = Second\nmac = 0a0b0c0d0e0f\n");
        List<BLEConnection.BLE_devices> found = new BLEConnection().Find_BLE_Devices();
        // The second MAC was written in lower case and comes back as 12 upper-case hex digits; the
        // expected order is that of the file.
        Assert.Equal(new[] { "Test BP D0A1000000F1", "Second 0A0B0C0D0E0F" }, found.Select(d => d.deviceName + " " + d.MAC));
    }

    [Fact]
    public void ConnectsAndDisconnects()
    {
        BLEConnection connection = new BLEConnection();
        AbstractMeter meter = Connect(MeterType.BP, "", connection);
        Assert.True(connection.isConnect);
        meter.Disconnect();
        Assert.False(connection.isConnect);
        // Connect on the same meter object links again after Disconnect.
        Assert.True(meter.Connect(Mac));
        Assert.True(connection.isConnect);
    }

    [Fact]
    public void UnknownMacEndsInConnectToMeterException()
    {
        Meters("BP", "");
        // The file holds no meter with this address.
        Assert.Throws<ConnectToMeterException>(() => MeterManager.GetConnectedMeter(new BLEConnection(), MeterType.BP, "0A0B0C0D0E0F"));
    }

    [Fact]
    public void IdentifiesMeter()
    {
        // The reply to 0x24 carries the project's hex digit pairs, the sub-model counted from 'A'
        // = 1 and the user count, which defaults to 1.
        AbstractMeter meter = Connect(MeterType.BG, "project = 4299 C\nserial = 0123456789abcdef\nfirmware = 2023-11-02 3 12\n");
        MeterInfo info = meter.GetMeterInfo();
        Assert.Equal("4299 C 1", info.ProjectNo + " " + info.SubModel + " " + info.UserNumber);
        FirmwareInfo firmware = meter.GetFirmwareInfo();
        Assert.Equal("2023-11-02 3 12", firmware.Year + "-" + firmware.Month + "-" + firmware.Day + " " + firmware.MaskRev + " " + firmware.FirmwareRev);
        // 0x27 and 0x28 each return four serial bytes in reverse order; the test expects the 16
        // hex digits back as written.
        Assert.Equal("0123456789abcdef", meter.GetSerialNumber());
    }

    [Fact]
    public void LegacyGlucoseMeterIsIdentifiedAfterTimeout()
    {
        BLEConnection connection = new BLEConnection();
        // silent = 24 makes the meter ignore opcode 0x24, so only the 0x22 reply, the project
        // number as a 16-bit value, is left to identify it; the sub-model comes back empty.
        AbstractMeter meter = Connect(MeterType.BG, "project = 4270\nsilent = 24\n", connection);
        // Receive(int) reads RxTimeoutInMs on each call, so lowering it after connecting shortens
        // the wait for the unanswered 0x24.
        connection.RxTimeoutInMs = 100;
        MeterInfo info = meter.GetMeterInfo();
        Assert.Equal("4270  1", info.ProjectNo + " " + info.SubModel + " " + info.UserNumber);
    }

    [Fact]
    public void ReadsAndSetsClock()
    {
        // The meter keeps its clock as an offset from the PC's time, and 0x33 replaces that
        // offset, so a set time reads back and keeps running.
        AbstractMeter meter = Connect(MeterType.IRT, "clock = 2024-03-15 10:30\n");
        Assert.Equal(new DateTime(2024, 3, 15, 10, 30, 0), meter.GetDateTime());
        meter.SetDateTime(new DateTime(2025, 12, 31, 23, 59, 0));
        Assert.Equal(new DateTime(2025, 12, 31, 23, 59, 0), meter.GetDateTime());
    }

    [Theory]
    [InlineData(MeterType.BG, "6F301E0878001900", "Glucose:120,CodeNo:0,BloodPara1:Gen,BloodPara2:Glucose,Status:Normal")]
    [InlineData(MeterType.BP, "6F305E088C645A50", "Systolic:140,Diastolic:90,MAP:100,Pulse:80,Arrhy:True")]
    [InlineData(MeterType.IRT, "6F305E086D01FA00", "ObjectTemperature:36.5,AmbientTemperature:25,ObjectType:Forehead")]
    [InlineData(MeterType.SPO2, "6F301E0861000048", "SPO2:97,Pulse:72")]
    [InlineData(MeterType.BGandBP, "6F301E0878001900", "Glucose:120,CodeNo:0,BloodPara1:Gen")]
    [InlineData(MeterType.BGandBP, "6F309E08785A5048", "Systolic:120,Diastolic:80,MAP:90,Pulse:72")]
    public void DownloadsRecords(MeterType type, string raw, string values)
    {
        // Each raw record goes to slot 1 ahead of Glucose120, so two records are expected and
        // records[0] is the one under test; StandInMeter serves its first four bytes for 0x25 and
        // its last four for 0x26.
        AbstractMeter meter = Connect(type, "record = 1 " + raw + "\n" + Glucose120);
        List<AbstractRecord> records = meter.GetCurrentUserAllRecord();
        Assert.Equal(2, records.Count);
        Assert.Equal(new DateTime(2024, 3, 15, 8, 30, 0), records[0].MeasureDateTime);
        Assert.Contains(values, records[0].ToString());
    }

    [Fact]
    public void DownloadsEachUserSlotOfMultiUserMeter()
    {
        // users = 2 1 gives two slots with slot 1 current: one record there and two in slot 2;
        // GetRecord index 1 is slot 2's second record, expected as 130/84.
        AbstractMeter meter = Connect(MeterType.BP, "users = 2 1\nrecord = 1 6F301E08785A5048\nrecord = 2 6F301E08785A5048\nrecord = 2 6F30000A82605446\n");
        Assert.Equal(2, meter.GetMeterInfo().UserNumber);
        Assert.Single(meter.GetCurrentUserAllRecord());
        Assert.Equal(2, meter.GetRecordAmount(MeterUserNo.User2));
        Assert.Contains("Systolic:130,Diastolic:84", meter.GetRecord(1, MeterUserNo.User2).ToString());

        // The same layout on a two-user glucose meter: Glucose120 in slot 1 and one record of 180
        // in slot 2.
        meter = Connect(MeterType.BG, "project = 4299 A\nusers = 2 1\n" + Glucose120 + "record = 2 6F302D0CB4001980\n");
        Assert.Contains("Glucose:180", meter.GetAllRecord(MeterUserNo.User2).Single().ToString());
    }

    [Fact]
    public void ClearsRecords()
    {
        AbstractMeter meter = Connect(MeterType.BG, Glucose120);
        Assert.Equal(1, meter.GetCurrentUserRecordAmount());
        // For 0x2B a glucose meter with project 0000 reports one more than it holds once it holds
        // any, yet 1 is expected before the clear and 0 after.
        meter.ClearAllRecords(MeterUserNo.CurrentUser);
        Assert.Equal(0, meter.GetCurrentUserRecordAmount());
    }

    [Theory]
    [InlineData("4230")]
    [InlineData("4232")]
    [InlineData("4240")]
    [InlineData("4255")]
    public void ClearOnUnlockModelsIsRefusedToEndUsers(string project)
    {
        // Each model holds two records, and the refused clear must leave both.
        AbstractMeter meter = Connect(MeterType.BG, "project = " + project + "\n" + Glucose120 + Glucose120);
        Assert.Throws<NotSupportToEndUserException>(() => meter.ClearAllRecords(MeterUserNo.CurrentUser));
        Assert.Equal(2, meter.GetCurrentUserRecordAmount());
    }

    [Fact]
    public void PowersOff()
    {
        BLEConnection connection = new BLEConnection();
        AbstractMeter meter = Connect(MeterType.IRT, "", connection);
        // 0x50 is answered, then the meter powers off, unlinks and drops the link, so PowerOff
        // returns true and isConnect turns false.
        Assert.True(meter.PowerOff());
        Assert.False(connection.isConnect);
    }

    [Fact]
    public void ReadsAndSetsGlucoseSettings()
    {
        // warning = 1 70 130 fills warning slot 1, which readWarningRange is expected to reach for
        // AC; the flag bytes and both range lines must read back as mmol/L, 12-hour time and a
        // 20-600 glucose range.
        GenBgmMeter meter = (GenBgmMeter)Connect(MeterType.BG, "flag = 09000000\nwarning = 1 70 130\nrange = 0 2 60\nrange = 1 3 240\n");
        // readMeasureRange reads the model from the meter info, so the meter is identified first.
        meter.GetMeterInfo();
        BGSystemFlag flag = new BGSystemFlag();
        Assert.True(meter.readBGSystemFlag(ref flag));
        Assert.Equal(BGUnitEnum.mmolL, flag.BGUnit);
        Assert.Equal(TimeExpEnum.Exp12, flag.TimeExpression);
        int low = 0, high = 0;
        Assert.True(meter.readWarningRange(BloodParameter1.AC, ref low, ref high));
        Assert.Equal(new[] { 70, 130 }, new[] { low, high });
        // 0x3F stores bytes 4 and 5 under the slot named in byte 2 and echoes them, so PC reads
        // back 80-200.
        Assert.True(meter.setWarningRange(BloodParameter1.PC, 80, 200));
        meter.readWarningRange(BloodParameter1.PC, ref low, ref high);
        Assert.Equal(new[] { 80, 200 }, new[] { low, high });
        Assert.True(meter.readMeasureRange(BloodParameter2.Glucose, ref low, ref high));
        Assert.Equal(new[] { 20, 600 }, new[] { low, high });
    }

    [Fact]
    public void RatesGlucoseByMeterRangeElseFallbackRange()
    {
        // 300 is above the meter's 50-200 but within the fallback 20-600; 65535 marks no reading.
        string records = "record = 1 6F301E082C011900\nrecord = 1 6F301E08FFFF1900\n";
        AbstractMeter meter = Connect(MeterType.BG, "range = 0 5 20\nrange = 1 3 240\n" + records);
        Assert.Equal("High Invalid", Statuses(meter));
        // Without range lines every 0x2F range request reads 0, 0, and the same 300 is then rated
        // Normal.
        meter = Connect(MeterType.BG, records);
        Assert.Equal("Normal Invalid", Statuses(meter));
        // A combined meter's glucose of 255 is a reading like any other.
        meter = Connect(MeterType.BGandBP, "record = 1 6F301E08FF001900\n");
        Assert.Equal(BloodMeasuredStatus.Normal, ((BloodGlucose2in1)meter.GetCurrentUserAllRecord().Single()).MeasuredStatus);
    }

    static string Statuses(AbstractMeter meter)
    {
        return string.Join(" ", meter.GetCurrentUserAllRecord().Select(r => ((BloodGlucose)r).MeasuredStatus));
    }

    [Fact]
    public void AdjustsGlucoseRecordCountsByModel()
    {
        // Replies to 0x2B against the expected amounts: 4255 with no records replies 0xFFFF and 0
        // is expected; 4240 with 449 records replies 448 and 448 is expected; 4230 D with one
        // record replies 0 and 1 is expected.
        Assert.Equal(0, Connect(MeterType.BG, "project = 4255\n").GetCurrentUserRecordAmount());
        Assert.Equal(448, Connect(MeterType.BG, "project = 4240\n" + string.Concat(Enumerable.Repeat(Glucose120, 449))).GetCurrentUserRecordAmount());
        Assert.Equal(1, Connect(MeterType.BG, "project = 4230 D\n" + Glucose120).GetCurrentUserRecordAmount());
    }

    /// <summary>
    /// Spoils one byte of the next Faults replies: the checksum itself, or another byte with the
    /// checksum made to fit.
    /// </summary>
    class FaultyConnection : BLEConnection
    {
        /// <summary>
        /// Faults counts down once per reply; SpoiledByte is the index of the byte that gets
        /// flipped.
        /// </summary>
        public int Faults, SpoiledByte;

        public override byte[] Receive(int rxCmdLength)
        {
            byte[] reply = base.Receive(rxCmdLength);
            // Post-decrement: with Faults = 2 the first two replies are spoiled, then it drops
            // below zero and no more are.
            if (Faults-- > 0)
            {
                reply[SpoiledByte] ^= 1;
                // Any other byte gets a matching checksum, so only its content is wrong.
                if (SpoiledByte != 7)
                    reply[7] = MeterCmdUtil.CalcOneByteCheckSum(reply, 0, 6);
            }
            return reply;
        }
    }

    [Theory]
    [InlineData(7, typeof(CheckSumException))]
    [InlineData(1, typeof(MeterCommandException))]
    public void RetriesBadRepliesThenThrows(int spoiledByte, Type thrown)
    {
        FaultyConnection connection = new FaultyConnection { SpoiledByte = spoiledByte };
        AbstractMeter meter = Connect(MeterType.IRT, "clock = 2024-03-15 10:30\n", connection);
        // Set after connecting, so the replies read while connecting are untouched.
        connection.Faults = 2;
        // Two spoiled replies in a row are still recovered from; three make the read throw,
        // CheckSumException for a bad checksum and MeterCommandException when byte 1, the opcode,
        // is wrong.
        Assert.Equal(new DateTime(2024, 3, 15, 10, 30, 0), meter.GetDateTime());
        connection.Faults = 3;
        Assert.Throws(thrown, () => meter.GetDateTime());
    }

    [Fact]
    public void SpO2LiveData()
    {
        // 0x49 returns live[liveIndex % 2], which is 97/72 before any push. Each push tick moves
        // liveIndex on first, so pushes alternate 0 0 and 97 72, and the 0 0 one is flagged 0x10
        // and expected as finger_off. Each wave push takes two samples: IR carries 2048 and 2100,
        // R carries 1800 and 1850.
        GenSPO2Meter meter = (GenSPO2Meter)Connect(MeterType.SPO2, "live = 97 72\nlive = 0 0\nwave = 2048 1800\nwave = 2100 1850\n");
        Spo2RealTimeRecord now = meter.GetRealTimeRecord();
        Assert.Equal(new[] { 97, 72 }, new[] { now.Spo2Value, now.Pulse });

        List<string> events = new List<string>();
        meter.SPO2RealtimeDataEvent += m => { lock (events) events.Add(m.MeasureType + " " + m.Spo2Value + " " + m.Pulse); };
        // Wave1 is printed before Wave0, so the expected "IR 2048 2100" puts the first sample in
        // Wave1.
        meter.SPO2IRWaveEvent += w => { lock (events) events.Add("IR " + w.Wave1 + " " + w.Wave0); };
        meter.SPO2RWaveEvent += w => { lock (events) events.Add("R " + w.Wave1 + " " + w.Wave0); };
        Assert.True(meter.SPO2Monitoring(GenSPO2Meter.Monitor.Enable));
        Assert.True(meter.SPO2displayWaveform(GenSPO2Meter.Waveform.Enable));
        // StandInMeter pushes every 100 ms, giving about five ticks; Superset needs each of the
        // four strings at least once, and other events may appear too.
        Thread.Sleep(500);
        meter.SPO2Monitoring(GenSPO2Meter.Monitor.Disable);
        lock (events)
            Assert.Superset(new HashSet<string> { "Normal 97 72", "finger_off 0 0", "IR 2048 2100", "R 1800 1850" }, new HashSet<string>(events));
    }

    [Fact]
    public void DropsPushedFrameWithBadChecksum()
    {
        BLEConnection connection = new BLEConnection();
        GenSPO2Meter meter = (GenSPO2Meter)Connect(MeterType.SPO2, "", connection);
        int raised = 0;
        meter.SPO2RealtimeDataEvent += m => raised++;
        Assert.True(meter.SPO2Monitoring(GenSPO2Meter.Monitor.Enable));
        // rtEvent2 is a field-like event, so reflection reads its private delegate, the handlers
        // attached once monitoring was enabled, and invokes them as if the frame had been
        // notified.
        Delegate pushed = (Delegate)typeof(BLEConnection).GetField("rtEvent2", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(connection);
        byte[] frame = { 0x51, 0x4A, 97, 0x30, 72, 0, 0xA5, 0 };
        frame[7] = MeterCmdUtil.CalcOneByteCheckSum(frame, 0, 6);
        pushed.DynamicInvoke(frame);
        // Makes the checksum one too high; this copy must be dropped, leaving one raised event.
        frame[7]++;
        pushed.DynamicInvoke(frame);
        Assert.Equal(1, raised);
    }
}
