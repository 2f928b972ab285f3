/*
 * Holds a glucose unit and a time-expression setting as plain read-write properties, with no
 * checks or logic.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public class BGSystemFlag
    {
        private BGUnitEnum _BGUnit;
        private TimeExpEnum _TimeExp;

        public BGUnitEnum BGUnit
        {
            get { return this._BGUnit; }
            set { this._BGUnit = value; }
        }

        public TimeExpEnum TimeExpression
        {
            get { return this._TimeExp; }
            set { this._TimeExp = value; }
        }
    }


}
