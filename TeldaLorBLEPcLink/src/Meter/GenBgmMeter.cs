/*
 * Talks to a blood-parameter meter over an AbstractConnection, sending seven-byte commands that
 * open with 0x51 and close with 0xA3 and asking for eight-byte replies. GetMeterInfo identifies
 * the model into meterInfo. GetRecordAmount, GetRecord and ClearAllRecords branch on its project
 * number, and GetRecordAmount and ClearAllRecords identify the meter first when that number is
 * "0000". GetRecordAmount also empties SpecRangeList, which GetRecord then fills one blood type at
 * a time through readMeasureRange, falling back to the Spec* properties when a read fails. The
 * remaining helpers read and write the unit and date flags, warning ranges and module mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter
{
    public class GenBgmMeter : AbstractMeter
    {
        /// <summary>
        /// Per-blood-type cache of measurement ranges. GetRecordAmount replaces it with an empty
        /// list, and GetRecord adds one entry the first time it meets each BloodPara2, failed reads
        /// included, so a failed read is not retried until the next GetRecordAmount.
        /// </summary>
        private List<SpecRangeStruct> SpecRangeList;

        /// <summary>
        /// One cache entry. When bReadSpecRangeOK is false, LowValue and HighValue are not used,
        /// and GetRecord takes its limits from the Spec* properties instead.
        /// </summary>
        public struct SpecRangeStruct
        {
            public BloodParameter2 SpecType;
            public bool bReadSpecRangeOK;
            public int LowValue;
            public int HighValue;
        }

        #region Properties
        /// <summary>
        /// These are fallback inclusive limits for glucose, in the same units as the record's
        /// Value. GetRecord applies a pair only when the meter's own range for that blood type was
        /// not read, and every Spec* pair below works the same way for its own blood type.
        /// </summary>
        private int _SpecGlucoseLow = 20;
        public int SpecGlucoseLow
        {
            get { return _SpecGlucoseLow; }
            set { _SpecGlucoseLow = value; }

        }

        private int _SpecGlucoseHigh = 600;
        public int SpecGlucoseHigh
        {
            get { return _SpecGlucoseHigh; }
            set { _SpecGlucoseHigh = value; }
        }


        private int _SpecKetoneLow = 3;
        public int SpecKetoneLow
        {
            get { return _SpecKetoneLow; }
            set { _SpecKetoneLow = value; }

        }

        private int _SpecKetoneHigh = 240;
        public int SpecKetoneHigh
        {
            get { return _SpecKetoneHigh; }
            set { _SpecKetoneHigh = value; }
        }


        private int _SpecCHOLLow = 100;
        public int SpecCHOLLow
        {
            get { return _SpecCHOLLow; }
            set { _SpecCHOLLow = value; }

        }

        private int _SpecCHOLHigh = 400;
        public int SpecCHOLHigh
        {
            get { return _SpecCHOLHigh; }
            set { _SpecCHOLHigh = value; }
        }

        private int _SpecUALow = 30;
        public int SpecUALow
        {
            get { return _SpecUALow; }
            set { _SpecUALow = value; }

        }

        private int _SpecUAHigh = 200;
        public int SpecUAHigh
        {
            get { return _SpecUAHigh; }
            set { _SpecUAHigh = value; }
        }


        private int _SpecLACLow = 3;
        public int SpecLACLow
        {
            get { return _SpecLACLow; }
            set { _SpecLACLow = value; }

        }

        private int _SpecLACHigh = 198;
        public int SpecLACHigh
        {
            get { return _SpecLACHigh; }
            set { _SpecLACHigh = value; }
        }




        private int _SpecHbLow = 68;
        public int SpecHbLow
        {
            get { return _SpecHbLow; }
            set { _SpecHbLow = value; }

        }

        private int _SpecHbHigh = 240;
        public int SpecHbHigh
        {
            get { return _SpecHbHigh; }
            set { _SpecHbHigh = value; }
        }




        private int _SpecHCTLow = 0;
        public int SpecHCTLow
        {
            get { return _SpecHCTLow; }
            set { _SpecHCTLow = value; }

        }

        private int _SpecHCTHigh = 99;
        public int SpecHCTHigh
        {
            get { return _SpecHCTHigh; }
            set { _SpecHCTHigh = value; }
        }


        #endregion

        public GenBgmMeter(AbstractConnection connection)
            : base(connection)
        {
        }

        public GenBgmMeter(AbstractConnection connection, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes)
            : base(connection, txCommandDelayInMs, rxTimeoutInMS, retryTimes)
        {
        }

        /// <summary>
        /// Returns how many records can be read for userNo. The raw count from command 0x2B is
        /// adjusted differently depending on the project number.
        /// </summary>
        public override int GetRecordAmount(MeterUserNo userNo)
        {
            if (IsSingleUserMeter())//Force to be MeterUserNo.CurrentUser for single user machine
                userNo = MeterUserNo.CurrentUser;

            // Starting a count throws away the range cache, so GetRecord re-reads ranges from the
            // meter during the next download.
            SpecRangeList = new List<SpecRangeStruct>();
            SpecRangeList.Clear();


            // Reply bytes 2-3 hold the record count and bytes 4-5 a second count (conLeftAmount),
            // each low byte first.
            byte[] result = connection.SendAndReceive(new byte[] { 0x51, 0x2B, (byte)userNo, 0x00, 0x00, 0x00, 0xA3 }, 8);

            // Example: bytes 2 and 3 of 0x05 and 0x01 give (1 << 8) + 5 = 261.
            int recordAmount = (result[3] << 8) + result[2];
            int conLeftAmount = (result[5] << 8) + result[4];

            // Identification happens here only for the "0000" placeholder, and the switch below
            // depends on its result.
            if (this.meterInfo.ProjectNo == "0000") this.meterInfo = GetMeterInfo();

            switch (this.meterInfo.ProjectNo)
            {
                // Worked numbers: a raw 447 becomes 448, a raw 500 becomes 501 and is then capped
                // to 448, and 65535 becomes 0.
                case "4255":
                case "4240":
                    //1. 4255,4240機種共用，當為空機時，儀器會得到0xffff，故自動加 +1
                    //2. 清除記錄 0xffff 亦需要加 +1
                    if (recordAmount == 65535)
                        recordAmount = 0;
                    else
                        recordAmount++;

                    //3. 4254,4240機型上限筆數為448
                    if (recordAmount > 448)
                        recordAmount = 448;
                    break;
                case "4230":
                    //4230機型：先detect是否為舊款機，若是，“記錄共用數量“ 直接加一表示可讀記錄數。
                    byte[] command;
                    command = connection.SendAndReceive(new byte[] { 0x51, 0x24, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8);

                    String batchMemo;
                    // Byte 3 is printed before byte 2, so bytes 0x30 and 0x42 in positions 2 and 3
                    // read as "4230".
                    batchMemo = String.Format("{0:X2}", command[3]) + String.Format("{0:X2}", command[2]);
                    // This is the same 0x24 reply GetMeterInfo reads, and its SubModel "D" comes
                    // from byte 4 being 4 there. Either an all-zero batch number or that sub-model
                    // gets the 65535-to-0 or +1 adjustment, here without the 448 cap.
                    if (batchMemo == "0000" || this.meterInfo.SubModel.ToUpper() == "D")
                    {
                        if (recordAmount == 65535)
                            recordAmount = 0;
                        else recordAmount++;
                    }
                    break;
                default:
                    // For other models the count drops by one only when it exceeds conLeftAmount
                    // by more than one. For example, 10 and 5 give 9, 10 and 9 stay 10, and a zero
                    // count stays zero.
                    if (recordAmount > 0 && (recordAmount - conLeftAmount > 1))
                        recordAmount--;
                    break;
            }

            return recordAmount;
        }

        /// <summary>
        /// Reads one record with two commands (0x25 and 0x26) for the same index and user and
        /// decodes it as BloodGlucose. It then sets MeasuredStatus against the range for the
        /// record's blood type.
        /// </summary>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            int recIndexLo = 0, recIndexHi = 0;
            BloodGlucose bgRecord = null;

            int lowValue = 0, HighValue = 0;
            bool bReadSpecRangeOk = false;
            bool bFoundSpecRange = false;

            // Indexes above 255 are split into a low and a high byte, so 300 gives low 44 and high
            // 1. Smaller indexes leave the high byte at 0.
            if (recIndex > 255)
            {
                recIndexLo = recIndex & 0xFF;
                recIndexHi = recIndex >> 8;
            }
            else
            {
                recIndexLo = recIndex;
            }

            // A single-user meter is read as the current user, as GetRecordAmount counts it; the
            // meter is asked only when another slot is named.
            if (userNo != MeterUserNo.CurrentUser && IsSingleUserMeter())
                userNo = MeterUserNo.CurrentUser;


            // The two replies are joined below into one record, so both commands carry the same
            // index and user.
            byte[] command1 = connection.SendAndReceive(new byte[] { 0x51, 0x25, (byte)recIndexLo, (byte)recIndexHi, 0x00, (byte)userNo, 0xA3 }, 8);
            byte[] command2 = connection.SendAndReceive(new byte[] { 0x51, 0x26, (byte)recIndexLo, (byte)recIndexHi, 0x00, (byte)userNo, 0xA3 }, 8);

            // Bytes 2-5 of the 0x25 reply come first, then bytes 2-5 of the 0x26 reply; bytes 0,
            // 1, 6 and 7 of each reply are not used.
            bgRecord = new BloodGlucose((new Byte[] { command1[2], command1[3], command1[4], command1[5], command2[2], command2[3], command2[4], command2[5] }));


            // Search the cached spec range of the same blood type
            if (bgRecord != null)
            {
                // GetRecord can run before any GetRecordAmount call, so the cache is created on
                // demand here.
                if (SpecRangeList == null) SpecRangeList = new List<SpecRangeStruct>();

                // This is a linear search. The list holds at most one entry per BloodParameter2
                // value, because entries are added only when none matches.
                for (int i = 0; i < SpecRangeList.Count; i++)
                {
                    if (SpecRangeList[i].SpecType == bgRecord.BloodPara2)
                    {
                        bFoundSpecRange = true;
                        bReadSpecRangeOk = SpecRangeList[i].bReadSpecRangeOK;

                        if (bReadSpecRangeOk)
                        {
                            lowValue = SpecRangeList[i].LowValue;
                            HighValue = SpecRangeList[i].HighValue;
                        }
                        break;
                    }
                }

                // The first record of a blood type triggers a meter query. Its outcome, success or
                // not, is cached, so later records of that type need no extra round trips.
                if (!bFoundSpecRange)
                {
                    SpecRangeStruct tmpSpecRange = new SpecRangeStruct();
                    tmpSpecRange.SpecType = bgRecord.BloodPara2;
                    tmpSpecRange.bReadSpecRangeOK = readMeasureRange(bgRecord.BloodPara2, ref lowValue, ref HighValue);
                    tmpSpecRange.LowValue = lowValue;
                    tmpSpecRange.HighValue = HighValue;
                    SpecRangeList.Add(tmpSpecRange);

                    bReadSpecRangeOk = tmpSpecRange.bReadSpecRangeOK;
                }

                // Falls back to the Spec* properties. A blood type not listed keeps lowValue and
                // HighValue as they are, which is 0 and 0 after a failed read, so any nonzero
                // value is then High.
                if (!bReadSpecRangeOk)
                {
                    switch (bgRecord.BloodPara2)
                    {
                        case BloodParameter2.Glucose:
                            lowValue = SpecGlucoseLow;
                            HighValue = SpecGlucoseHigh;
                            break;
                        case BloodParameter2.Ketone:
                            lowValue = SpecKetoneLow;
                            HighValue = SpecKetoneHigh;
                            break;
                        case BloodParameter2.HCT:
                            lowValue = SpecHCTLow;
                            HighValue = SpecHCTHigh;
                            break;
                        case BloodParameter2.CHOL:
                            lowValue = SpecCHOLLow;
                            HighValue = SpecCHOLHigh;
                            break;
                        case BloodParameter2.HB:
                            lowValue = SpecHbLow;
                            HighValue = SpecHbHigh;
                            break;
                        case BloodParameter2.Lactate:
                            lowValue = SpecLACLow;
                            HighValue = SpecLACHigh;
                            break;
                        case BloodParameter2.UA:
                            lowValue = SpecUALow;
                            HighValue = SpecUAHigh;
                            break;
                    }
                }
                // 65535 marks an unusable reading; otherwise the range is inclusive. With the
                // glucose defaults of 20-600, a value of 600 is Normal, 15 is Low and 650 is High.
                if (bgRecord.Value == 65535)
                    bgRecord.MeasuredStatus = BloodMeasuredStatus.Invalid;
                else if (bgRecord.Value >= lowValue && bgRecord.Value <= HighValue)
                    bgRecord.MeasuredStatus = BloodMeasuredStatus.Normal;
                else if (bgRecord.Value < lowValue)
                    bgRecord.MeasuredStatus = BloodMeasuredStatus.Low;
                else if (bgRecord.Value > HighValue)
                    bgRecord.MeasuredStatus = BloodMeasuredStatus.High;
                else
                    bgRecord.MeasuredStatus = BloodMeasuredStatus.Invalid;
            }

            return bgRecord;
        }

        /// <summary>
        /// Identifies the meter, stores the result in meterInfo and returns it. When the 0x24 batch
        /// number is zero, or that query fails with a message containing "timeout", the project
        /// number comes from the 0x22 0xC2 query instead. In that case the meter counts as
        /// single-user with no sub-model.
        /// </summary>
        public override MeterInfo GetMeterInfo()
        {
            try
            {
                string projectNo;
                int userNumber;
                string subVersion;

                // Detect device is a new version or a legacy version.
                byte[] command;
                command = connection.SendAndReceive(new byte[] { 0x51, 0x24, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8);

                String batchMemo;
                // Built the same way as in GetRecordAmount, byte 3 then byte 2 as hex text; this
                // text becomes the project number itself in the else branch below.
                batchMemo = String.Format("{0:X2}", command[3]) + String.Format("{0:X2}", command[2]);

                if (batchMemo == "0000")
                {
                    command = connection.SendAndReceive(new byte[] { 0x51, 0x22, 0xC2, 0x00, 0x00, 0x00, 0xA3 }, 8);
                    // Formatted as decimal padded to four digits: bytes 4 and 5 of 0x92 and 0x10
                    // give 16 * 256 + 146 = 4242, so "4242".
                    projectNo = string.Format("{0:d4}", (command[5] * 256 + command[4]));
                    subVersion = String.Empty;
                    userNumber = 1;
                }
                else
                {
                    projectNo = batchMemo;
                    // The sub-model is a letter counted from 'A' = 1, so a byte 4 of 4 gives "D".
                    // Byte 5 is taken as the user count.
                    subVersion = string.Concat((char)(64 + command[4]));
                    userNumber = command[5];
                }

                this.meterInfo = new MeterInfo(projectNo, subVersion, userNumber);
                return this.meterInfo;
            }
            catch(Exception ex)
            {
                // Only timeouts fall back, and the message test ignores case. Any other exception,
                // or a failure of the fallback query itself, reaches the caller.
                if (ex.Message.ToLower().Contains("timeout"))
                {
                    byte[] command;
                    string projectNo;
                    int userNumber;
                    string subVersion;

                    command = connection.SendAndReceive(new byte[] { 0x51, 0x22, 0xC2, 0x00, 0x00, 0x00, 0xA3 }, 8);
                    projectNo = string.Format("{0:d4}", (command[5] * 256 + command[4]));
                    subVersion = String.Empty;
                    userNumber = 1;

                    this.meterInfo = new MeterInfo(projectNo, subVersion, userNumber);
                    return this.meterInfo;
                    
                    
                }
                else
                    throw ;
            }
        }


        /// <summary>
        /// Four project numbers are cleared here with an unlock followed by two 0x32 block-clear
        /// commands, 0xFC and then 0xFE. Every other model uses AbstractMeter's clearing, and only
        /// that path receives userNo.
        /// </summary>
        public override void ClearAllRecords(MeterUserNo userNo)
        {
            // A null meterInfo or the unidentified "0000" project number triggers identification.
            if (meterInfo == null || meterInfo.ProjectNo == "0000")
                meterInfo = GetMeterInfo();

            switch (this.meterInfo.ProjectNo)
            {
                // The pair passed to Unlock is the project number read as two hex bytes, low pair
                // first, so "4255" gives 0x55, 0x42. The other three cases follow the same
                // pattern.
                case "4255":
                    {
                        //10.1 Memory stored data clear operation
                        Unlock(0x55, 0x42);// memory operations unlock
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFC, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // memory block clear
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFE, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // qc block clear

                        break;
                    }

                case "4232":
                    {
                        //10.1 Memory stored data clear operation
                        Unlock(0x32, 0x42);// memory operations unlock
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFC, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // memory block clear
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFE, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // qc block clear

                        break;
                    }

                case "4230":
                    {
                        //10.1 Memory stored data clear operation
                        Unlock(0x30, 0x42);// memory operations unlock
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFC, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // memory block clear
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFE, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // qc block clear

                        break;
                    }
                case "4240":
                    {
                        //10.1 Memory stored data clear operation
                        Unlock(0x40, 0x42);// memory operations unlock
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFC, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // memory block clear
                        connection.SendAndReceive(new byte[] { 0x51, 0x32, 0xFE, 0x00, 0xFF, 0xFF, 0xA3 }, 8); // qc block clear

                        break;
                    }
                default:
                    base.ClearAllRecords(userNo);
                    break;

            }
        }

        #region BGM special functions

        /// <summary>
        /// readMeasureRange enters BGM mode before the range query on project "4261" and returns to
        /// MCU mode after the query or an exception.
        /// </summary>
        enum ModuleModeEnum : byte { BGM = 0xBA, MCU = 0xCD }; //0xBA(186):bgm mode, 0XCD(205):mcu mode

        /// <summary>
        /// Read-modify-write of the system flag. It rewrites only bit 0 (BGUnit) and bit 3
        /// (TimeExpression) of byte 2, copies bytes 3-5 and sends command 0x31. It then reads the
        /// flag again and returns true only if both fields match the request. A failed first read
        /// returns false without writing.
        /// </summary>
        private bool setBGSystemFlag(BGSystemFlag sysFlag)
        {
            bool res = false;

            byte[] r01H = readBGSystemFlag();
            byte[] wCmd = new byte[7];
            byte[] wRes;
            BGSystemFlag rSysFlag = new BGSystemFlag();

            if (r01H != null && r01H.Length == 8)
            {
                //Write BGSystemFlag to 02H
                wCmd[0] = 0x51;
                wCmd[1] = 0x31;
                // Example: a byte 2 of 0x0A with BGUnit 1 and TimeExpression 0 becomes 0x0B after
                // this line and 0x03 after the next; all other bits survive.
                wCmd[2] = Convert.ToByte((r01H[2] & 0xFE) + (byte)sysFlag.BGUnit);
                wCmd[2] = Convert.ToByte((wCmd[2] & 0xF7) + ((byte)sysFlag.TimeExpression << 3));
                wCmd[3] = r01H[3];
                wCmd[4] = r01H[4];
                wCmd[5] = r01H[5];
                wCmd[6] = 0xA3;

                wRes = connection.SendAndReceive(wCmd, 8);

                //Read and confirm BGSystemFlag
                byte[] r02H = readBGSystemFlag();
                // Only the read-back decides the result; the reply to the write is not inspected.
                if (r02H != null)
                {
                    rSysFlag.BGUnit = (BGUnitEnum)(r02H[2] & 0x01);
                    rSysFlag.TimeExpression = (TimeExpEnum)((r02H[2] & 0x08) >> 3);
                    if (rSysFlag.BGUnit == sysFlag.BGUnit && rSysFlag.TimeExpression == sysFlag.TimeExpression)
                        res = true;
                }

            }

            return res;
        }

        /// <summary>
        /// Bit0: the BG unit of meter
        /// 0: mg/dL
        /// 1: mmol/L
        /// 
        /// Bit3: the time expressions of meter
        /// 0: D/M/Y
        /// 1: M/D/Y
        /// 
        /// </summary>
        /// <returns>BGSystemFlag byte [] command</returns>
        internal byte[] readBGSystemFlag()
        {
            // Any exception, or a reply that is not exactly eight bytes long, is turned into null.
            try
            {
                byte[] res = connection.SendAndReceive(new byte[] { 0x51, 0x21, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8);
                if (res != null && res.Length == 8)
                    return res;
                else
                    return null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Bit0: the BG unit of meter
        /// 0: mg/dL
        /// 1: mmol/L
        /// 
        /// Bit3: the time expressions of meter
        /// 0: D/M/Y
        /// 1: M/D/Y
        /// 
        /// </summary>
        /// <param name="sysFlag">BGSystemFlag enum</param>
        /// <returns>bool</returns>
        public bool readBGSystemFlag(ref BGSystemFlag sysFlag)
        {
            // Decodes bits 0 and 3 of reply byte 2 into sysFlag. On a null read, sysFlag is left
            // unchanged and false is returned.
            bool res = false;
            byte[] rC = readBGSystemFlag();
            if (rC != null)
            {
                sysFlag.BGUnit = (BGUnitEnum)(rC[2] & 0x01);
                sysFlag.TimeExpression = (TimeExpEnum)((rC[2] & 0x08) >> 3);
                res = true;
            }

            return res;
        }

        /// <summary>
        /// Writes a warning range with command 0x3F and confirms it by reading it back. The result
        /// is true only when the read-back equals both arguments, and only the Gen, AC and PC types
        /// are accepted.
        /// </summary>
        public bool setWarningRange(BloodParameter1 bgType, int LowerValue, int UpperValue)
        {

            bool res = false;
            int lowVal = 0;
            int upperVal = 0;

            if (bgType == BloodParameter1.Gen || bgType == BloodParameter1.AC || bgType == BloodParameter1.PC)
            {

                // Both bounds must fit in one byte and be nonzero, with the upper strictly above
                // the lower. So 70 and 180 pass, while 0 and 180, or 180 and 180, are refused
                // without contacting the meter. Exceptions from the send are not caught here.
                if ((LowerValue > 0 && LowerValue <= 255) && (UpperValue > 0 && UpperValue <= 255) && (UpperValue > LowerValue))
                {
                    byte[] rC = connection.SendAndReceive(new byte[] { 0x51, 0x3F, (byte)bgType, 0x00, (byte)LowerValue, (byte)UpperValue, 0xA3 }, 8);
                    if (rC != null && rC.Length == 8)
                    {
                        //read back to confirm.                        
                        res = readWarningRange(bgType, ref lowVal, ref upperVal);
                        // A read-back that fails or differs in either bound makes the whole call
                        // false, even though the write was already sent.
                        if (res && lowVal == LowerValue && upperVal == UpperValue)
                            res = true;
                        else
                            res = false;
                    }
                }
            }

            return res;
        }

        /// <summary>
        /// Sends command 0x2F and takes the low bound from reply byte 4 and the high bound from
        /// byte 5. The ref arguments change only on success, and any exception gives false.
        /// </summary>
        public bool readWarningRange(BloodParameter1 bgType, ref int LowerValue, ref int UpperValue)
        {
            bool res = false;
            try
            {
                if (bgType == BloodParameter1.Gen || bgType == BloodParameter1.AC || bgType == BloodParameter1.PC)
                {
                    byte[] rC = connection.SendAndReceive(new byte[] { 0x51, 0x2F, (byte)bgType, 0x00, 0x00, 0x00, 0xA3 }, 8);
                    if (rC != null && rC.Length == 8)
                    {
                        LowerValue = rC[4];
                        UpperValue = rC[5];
                        res = true;
                    }
                }

                return res;
            }
            catch
            {
                return res;
            }

        }

        /// <summary>
        /// Queries the meter's measurement range for one blood type and writes lowValue and
        /// HighValue only on success; unlisted types return false at once. For project "4261" the
        /// query runs in BGM mode with a longer timeout. Every other model sends two queries and
        /// compares their replies.
        /// </summary>
        public bool readMeasureRange(BloodParameter2 bloodType, ref int lowValue, ref int HighValue)
        {
            bool res = false;
            byte[] rXRangeC, rYRangeC;

            byte[] xRangeCmd = new byte[7];
            byte[] yRangeCmd = new byte[7];

            //parameter 1: range type
            //parameter 2: measured value unit,  0x00: unit of measured values are decimal, 0x01: unit of measured values are 1/10
            byte rangeType = 0x00, unitType = 0x01;
            // The timeout is saved so the "4261" path can put the connection's timeout back after
            // raising it.
            int rxTimeOut = connection.RxTimeoutInMs;

            try
            {
                // rangeType goes into byte 3 of the first query and unitType into byte 3 of the
                // second.
                switch (bloodType)
                {
                    case BloodParameter2.Glucose://執行測量值範圍的讀出:血糖 0x00(生日為 JAN)
                        rangeType = 0x00;
                        unitType = 0x01;
                        break;
                    case BloodParameter2.Ketone://執行測量值範圍的讀出:血糖 0x01(生日為 Feb)
                        rangeType = 0x01;
                        unitType = 0x00;
                        break;
                    case BloodParameter2.UA://執行測量值範圍的讀出:血糖 0x02(生日為 MAC)
                        rangeType = 0x02;
                        unitType = 0x00;
                        break;
                    case BloodParameter2.CHOL://執行測量值範圍的讀出:血糖 0x03(生日為 Mar)
                        rangeType = 0x03;
                        unitType = 0x00;
                        break;
                    case BloodParameter2.HB://執行測量值範圍的讀出:血糖 0x04(生日為 MAY)
                        rangeType = 0x04;
                        unitType = 0x01;
                        break;
                    case BloodParameter2.Lactate://執行測量值範圍的讀出:血糖 0x05(生日為 July)
                        rangeType = 0x05;
                        unitType = 0x00;
                        break;
                    case BloodParameter2.HCT://執行測量值範圍的讀出:血糖 0x06(生日為 JUN)
                        rangeType = 0x06;
                        unitType = 0x00;
                        break;
                    default:
                        return res;
                }


                xRangeCmd[0] = 0x51;
                xRangeCmd[1] = 0x2F;
                xRangeCmd[2] = 0xA2;
                xRangeCmd[3] = rangeType;
                xRangeCmd[4] = 0x00;
                xRangeCmd[5] = 0x00;
                xRangeCmd[6] = 0xA3;

                yRangeCmd[0] = 0x51;
                yRangeCmd[1] = 0x2F;
                yRangeCmd[2] = 0xA2;
                yRangeCmd[3] = unitType;
                yRangeCmd[4] = 0x00;
                yRangeCmd[5] = 0x00;
                yRangeCmd[6] = 0xA3;

                // This relies on meterInfo being identified already; GetRecordAmount and
                // ClearAllRecords identify the meter when the project number is "0000".
                switch (this.meterInfo.ProjectNo)
                {
                    case "4261":
                        //1.Switch to BGM mode
                        if (!SwitchMode(ModuleModeEnum.BGM))
                            break;

                        //2.Send commands and paser results
                        // Timeout raised to 1200 ms for this query and restored afterwards.
                        connection.RxTimeoutInMs = 1200;

                        rXRangeC = connection.SendAndReceive(xRangeCmd, 8);
                        // The reply must echo the first four command bytes, and a 0,0 range counts
                        // as not set. In this branch the values are kept as received.
                        if (rXRangeC != null && rXRangeC.Length == 8 && rXRangeC[0] == 0x51 && rXRangeC[1] == 0x2F && rXRangeC[2] == 0xA2 && rXRangeC[3] == xRangeCmd[3])
                        {
                            if (rXRangeC[4] == 0x00 && rXRangeC[5] == 0x00)
                            {
                                res = false;
                            }
                            else
                            {
                                lowValue = rXRangeC[4]; HighValue = rXRangeC[5]; res = true;
                            }
                        }

                        //3.Roll back mode and timeout setting
                        SwitchMode(ModuleModeEnum.MCU);
                        connection.RxTimeoutInMs = rxTimeOut;
                        break;

                    default:
                        //執行測量值範圍的讀出:血糖 0x0(生日為 Jan)
                        rXRangeC = connection.SendAndReceive(xRangeCmd, 8);
                        //執行測量值範圍的讀出:血糖 0x1(生日為 FEb)
                        rYRangeC = connection.SendAndReceive(yRangeCmd, 8);

                        // The range counts as not set when it is 0,0 or when both queries returned
                        // the same bytes 4 and 5.
                        if (rXRangeC != null && rXRangeC.Length == 8 && rXRangeC[0] == 0x51 && rXRangeC[1] == 0x2F && rXRangeC[2] == 0xA2 && rXRangeC[3] == xRangeCmd[3])
                        {
                            if ((rXRangeC[4] == 0x00 && rXRangeC[5] == 0x00) || (rXRangeC[4] == rYRangeC[4] && rXRangeC[5] == rYRangeC[5]))
                            {
                                res = false;
                            }
                            else
                            {
                                lowValue = rXRangeC[4]; HighValue = rXRangeC[5];

                                // Glucose and CHOL arrive in tens, so a reply of 2 and 60 becomes
                                // 20 and 600.
                                if (bloodType == BloodParameter2.Glucose ||
                                     bloodType == BloodParameter2.CHOL)
                                {
                                    lowValue = lowValue * 10;
                                    HighValue = HighValue * 10;
                                }

                                res = true;
                            }
                        }

                        break;
                }


                return res;
            }
            catch
            {
                // For "4261" the exception may come after the mode switch or the timeout change,
                // so both are restored here before returning false.
                if (this.meterInfo.ProjectNo == "4261")
                {
                    SwitchMode(ModuleModeEnum.MCU);
                    connection.RxTimeoutInMs = rxTimeOut;
                }

                return false;
            }
        }


        /// <summary>
        /// Switch module mode
        /// </summary>
        /// <param name="mType">
        /// 0xBA(186):BGM mode
        /// 0XCD(205):MCU mode
        /// </param>
        /// <returns>retrun false if failed</returns>
        private bool SwitchMode(ModuleModeEnum mType)
        {
            // Returns true only when an eight-byte reply echoes the requested mode in byte 2; any
            // exception gives false.
            bool res = false;
            byte[] rCmd;

            byte[] cmd = new byte[7];

            cmd[0] = 0x51;
            cmd[1] = 0xBE;
            cmd[2] = (byte)mType; //0xBA(186):bgm mode, 0XCD(205):mcu mode
            cmd[3] = 0x00;
            cmd[4] = 0x00;
            cmd[5] = 0x00;
            cmd[6] = 0xA3;

            try
            {
                rCmd = connection.SendAndReceive(cmd, 8);
                if (rCmd != null && rCmd.Length == 8)
                {
                    if (rCmd[2] == (byte)mType)
                        res = true;
                }
                return res;
            }
            catch
            {
                return false;
            }

        }


        #endregion BGM special functions



    }
}
