/*
 * Drives a meter over an AbstractConnection using a fixed request frame: seven bytes made of 0x51,
 * a command byte, four argument bytes and 0xa3, each sent through SendAndReceive with an expected
 * reply length of 8, where bytes 2 to 5 of the reply carry the data. Connect clears the cached
 * MeterInfo. The first later call that needs it queries command 0x24 and caches the result, and
 * GetRecordAmount and ClearAllRecords reach it through IsSingleUserMeter. Record reading is split:
 * GetRecordAmount counts, GetAllRecord loops, and each subclass decodes one record in the abstract
 * GetRecord. Dates use one packed two-byte layout for both reading and writing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using log4net;
using System.Text;
using TeldaLor.BLE_PcLink.Meter.Record;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Exceptions;
using Windows.Storage.Streams;

namespace TeldaLor.BLE_PcLink.Meter
{
    public abstract class AbstractMeter
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(AbstractMeter));

        /// <summary>
        /// Cached after the first GetMeterInfo call, and dropped on Connect, so a reconnect to a
        /// different meter asks it again.
        /// </summary>
        protected MeterInfo meterInfo = null;
        /// <summary>
        /// Shared with whoever built this meter; the timing constructor writes its settings onto
        /// this same object.
        /// </summary>
        protected AbstractConnection connection;

        public AbstractMeter(AbstractConnection connection)
        {
            this.connection = connection;
        }

        /// <summary>
        /// The three timing values are set on the passed connection object, so they apply to every
        /// user of that object.
        /// </summary>
        public AbstractMeter(AbstractConnection connection, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : this(connection)
        {
            this.connection.TxCommandDelayInMs = txCommandDelayInMs;
            this.connection.RxTimeoutInMs = rxTimeoutInMS;
            this.connection.RetryTimes = retryTimes;
        }

        /// <summary>
        /// Returns ConnectMeter's result unchanged; the cache is cleared even when that result is
        /// false.
        /// </summary>
        public bool Connect(string mac)
        {
            meterInfo = null;
            return connection.ConnectMeter(mac);
        }

        public void Disconnect()
        {
            connection.DisconnectMeter();
        }

        /// <summary>
        /// The project number is bytes 3 and 2 as hex, high byte first. For example, 0x12 and 0x34
        /// give "3412".
        /// </summary>
        public virtual MeterInfo GetMeterInfo()
        {
            try
            {
                if (meterInfo == null)
                {
                    // Reply bytes 2 and 3 hold the project number, byte 4 the sub-model and byte 5
                    // the user count that IsSingleUserMeter tests.
                    var rx24Cmd = connection.SendAndReceive(new byte[] { 0x51, 0x24, 0, 0, 0, 0, 0xa3 }, 8);
                  
                    string projectNo = string.Format("{0:X2}", rx24Cmd[3]) + string.Format("{0:X2}", rx24Cmd[2]);
                    // The sub-model is offset from '@'. For example, a value of 1 gives "A".
                    string subModel = "" + (char)(64 + rx24Cmd[4]);
                    Int32 userNumber = rx24Cmd[5];
                    meterInfo = new MeterInfo(projectNo, subModel, userNumber);
                    log.Debug(meterInfo);
                }
                return meterInfo;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public virtual FirmwareInfo GetFirmwareInfo()
        {
            try
            {
                var rx29Cmd = connection.SendAndReceive(new byte[] { 0x51, 0x29, 0, 0, 0, 0, 0xa3 }, 8);

                // Byte 2 holds the day in its low five bits and the month's low three bits above
                // them; byte 3 holds the month's fourth bit in bit 0 and the year minus 2000 in
                // its upper seven bits. For example, 0x45 and 0x31 decode to day 5, month 2 + 8 =
                // 10 and year offset 24.
                int day = rx29Cmd[2] & 0x1f;
                int month = (rx29Cmd[2] >> 5) + ((rx29Cmd[3] & 0x01) << 3);
                int year = (rx29Cmd[3] >> 1) + 2000;

                int firmwareRev = rx29Cmd[5];
                int maskRev = rx29Cmd[4];
                
                // Each part becomes zero-padded text, the year to four digits and the month and
                // day to two, without checking that the parts form a real date.
                return new FirmwareInfo(string.Format("{0:D4}", year), string.Format("{0:D2}", month), string.Format("{0:D2}", day),maskRev, firmwareRev);
            }
            catch (Exception ex)
            {
                throw ex;
            }

        }

        public virtual DateTime GetDateTime()
        {
            try
            {
                var rx23Cmd = connection.SendAndReceive(new byte[] { 0x51, 0x23, 0, 0, 0, 0, 0xa3 }, 8);
                
                int day = rx23Cmd[2] & 0x1f;
                int month = (rx23Cmd[2] >> 5) + ((rx23Cmd[3] & 0x01) << 3);
                int year = (rx23Cmd[3] >> 1) + 2000;

                // Only the low six bits of byte 4 and the low five bits of byte 5 are used, and
                // seconds are always 0.
                int minute = rx23Cmd[4] & 0x3f;
                int hour = rx23Cmd[5] & 0x1f;

                // DateTime throws ArgumentOutOfRangeException if the decoded month or day is
                // invalid, such as a month field of 0 or above 12.
                DateTime dateTime = new DateTime(year, month, day, hour, minute, 0);

                log.Debug("Get System Clock Time : " + dateTime.ToString("yyyy/MM/dd HH:mm:ss"));
                return dateTime;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public virtual void SetDateTime(DateTime dateTime)
        {
            try
            {
                log.Debug("Set System Clock Time : " + dateTime.ToString("yyyy/MM/dd HH:mm:ss"));
                
                int year = dateTime.Year;
                int month = dateTime.Month;
                int day = dateTime.Day;

                int hour = dateTime.Hour;
                int minute = dateTime.Minute;

                byte[] setTimeCmd = new byte[7];
                setTimeCmd[0] = 0x51;
                setTimeCmd[1] = 0x33;
                // Packs the date in the layout the getters decode: month 10 and day 5 give (2 <<
                // 5) + 5 = 0x45, and year offset 24 gives (24 << 1) + 1 = 0x31. The byte casts
                // drop bits above eight, so only years 2000 to 2127 read back unchanged; seconds
                // are not sent.
                setTimeCmd[2] = (byte)(((month & 7) << 5) + day);
                setTimeCmd[3] = (byte)((((year - 2000) << 1) + (month >> 3)));
                setTimeCmd[4] = (byte)minute;
                setTimeCmd[5] = (byte)hour;
                setTimeCmd[6] = 0xa3;

                connection.SendAndReceive(setTimeCmd, 8);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public virtual int GetRecordAmount(MeterUserNo userNo)
        {
            // Single-user meters are always asked for the current user, whatever was requested;
            // this may first trigger the 0x24 query.
            if (IsSingleUserMeter())
            {
                userNo = MeterUserNo.CurrentUser;
            }
            try
            {
                byte[] sendCmd = new byte[] { 0x51, 0x2b, 0, 0, 0, 0, 0xa3 };

                sendCmd[2] = (byte) userNo;

                byte[] rx2bDataBytes = connection.SendAndReceive(sendCmd , 8);

                // The count is little-endian: bytes 0x2C and 0x01 give 1 * 256 + 44 = 300.
                Int32 recordAmount = rx2bDataBytes[3] * 256 + rx2bDataBytes[2];

                log.Debug("User(0:CurrentUser , 1:User1 , 2:User2 , 3:User3 , 4:User4) : " + (int)userNo);
                log.Debug("Storage Number : " + recordAmount);

                return recordAmount;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public virtual List<AbstractRecord> GetAllRecord(MeterUserNo userNo)
        {
            List<AbstractRecord> allRecordList = new List<AbstractRecord>();

            // Sends one record request per index from 0 to the count minus 1. A count of 0 gives
            // an empty list, and a failure on any record throws out of the whole call without
            // returning a partial list.
            int recordAmount = GetRecordAmount(userNo);
            
            for (int recIndex = 0; recIndex < recordAmount; ++recIndex)
            {
                allRecordList.Add(GetRecord(recIndex, userNo));
            }

            return allRecordList;
        }

        public abstract AbstractRecord GetRecord(Int32 recIndex , MeterUserNo userNo);

        public virtual int GetCurrentUserRecordAmount()
        {
            return GetRecordAmount(MeterUserNo.CurrentUser);
        }

        public virtual AbstractRecord GetCurrentUserRecord(Int32 recIndex)
        {
            return GetRecord(recIndex, MeterUserNo.CurrentUser);
        }

        public virtual List<AbstractRecord> GetCurrentUserAllRecord()
        {
            return GetAllRecord(MeterUserNo.CurrentUser);
        }

        public virtual bool PowerOff()
        {
            try
            {
                // Any failure is logged and turned into false instead of being thrown, unlike the
                // other commands.
                connection.SendAndReceive(new byte[] { 0x51, 0x50, 0, 0, 0, 0, 0xa3 }, 8,1);
                return true;
            }
            catch (Exception ex)
            {
                log.Debug(ex.Message);
            }
            return false;
        }

        public virtual void ClearAllRecords(MeterUserNo userNo)
        {
            try
            {
                // Single-user meters send user byte 0; other meters put the requested user number
                // in byte 2.
                if (IsSingleUserMeter())
                {
                    if (meterInfo == null)
                    {
                        connection.SendAndReceive(new byte[] { 0x51, 0x52, 0x00, 0x00, 0x00, 0x00, 0xa3 }, 8);
                    }
                    else
                    {
                        connection.SendAndReceive(new byte[] { 0x51, 0x52, 0x00, 0x00, 0x00, 0x00, 0xa3 }, 8);
                    }
                }
                else
                {
                    connection.SendAndReceive(new byte[] { 0x51, 0x52, (byte)userNo, 0x00, 0x00, 0x00, 0xa3 }, 8);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public virtual string GetSerialNumber()
        {
            try
            {
                var rx27Cmd = connection.SendAndReceive(new byte[] { 0x51, 0x27, 0, 0, 0, 0, 0xa3 }, 8);
                var rx28Cmd = connection.SendAndReceive(new byte[] { 0x51, 0x28, 0, 0, 0, 0, 0xa3 }, 8);

                // Builds 16 lowercase hex digits: reply bytes 5 down to 2 of command 0x28, then
                // reply bytes 5 down to 2 of command 0x27. For example, 0x28 bytes 01 02 03 04 at
                // positions 2 to 5 start the string with "04030201".
                StringBuilder SnStr = new StringBuilder();
                SnStr.Append(string.Format("{0:x2}",rx28Cmd[5]));
                SnStr.Append(string.Format("{0:x2}", rx28Cmd[4]));
                SnStr.Append(string.Format("{0:x2}", rx28Cmd[3]));
                SnStr.Append(string.Format("{0:x2}", rx28Cmd[2]));
                SnStr.Append(string.Format("{0:x2}", rx27Cmd[5]));
                SnStr.Append(string.Format("{0:x2}", rx27Cmd[4]));
                SnStr.Append(string.Format("{0:x2}", rx27Cmd[3]));
                SnStr.Append(string.Format("{0:x2}", rx27Cmd[2]));
                
                log.Debug("Serial Number : " + SnStr.ToString());

                return SnStr.ToString();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// The base version always throws; a subclass has to override it for the command to be
        /// sent.
        /// </summary>
        public virtual void Unlock(byte lowByteData, byte hiByteData)
        {
            throw new NotSupportToEndUserException();
        }


        /// <summary>
        /// A user number of 0 or 1 counts as single-user and any other value as multi-user; the
        /// second GetMeterInfo call reads the cache.
        /// </summary>
        protected bool IsSingleUserMeter()
        {
            if (GetMeterInfo().UserNumber == 0 || GetMeterInfo().UserNumber == 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
    }
}
