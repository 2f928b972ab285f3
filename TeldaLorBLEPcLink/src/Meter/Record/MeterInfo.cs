using System;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// Meter Infomation
    /// </summary>
    public class MeterInfo
    {
        /// <summary>
        /// Device identification from GetMeterInfo: "0000" is the unidentified value GenBgmMeter
        /// checks for before it identifies the meter.
        /// </summary>
        private String projectNo;

        /// <summary>
        /// Project number
        /// </summary>
        public String ProjectNo
        {
            get { return projectNo; }
        }

        private String subModel;

        /// <summary>
        /// Submodel
        /// </summary>
        public String SubModel
        {
            get { return subModel; }
        }

        /// <summary>
        /// 0 or 1 means single user, 2 or 4 the number of users, as ToString states.
        /// </summary>
        private int userNumber;

        /// <summary>
        /// User number
        /// </summary>
        public int UserNumber
        {
            get { return userNumber; }
        }

        /// <summary>
        /// Construct an instance of MeterInfo with specific criteria
        /// </summary>
        /// <param name="projectNo">Project Number</param>
        /// <param name="subModel">SubModel</param>
        /// <param name="userNumber">User Number</param>
        public MeterInfo(String projectNo, String subModel, int userNumber)
        {
            this.projectNo = projectNo;
            this.subModel = subModel;
            this.userNumber = userNumber;
        }        

        public override string ToString()
        {
            return "ProjectNo:" + ProjectNo + ",SubModel:" + SubModel + ",UserNumber( 0 or 1 means single user ,2 means 2 users,4 means 4 users):" + UserNumber;
        }
    }
}
