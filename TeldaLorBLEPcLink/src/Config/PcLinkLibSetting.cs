/*
 * Holds the library's version selection, EndUser, as a compile-time constant.
 */
using System;
namespace TeldaLor.BLE_PcLink.Config
{
        //version of PC-Link Library
       
        internal class PcLinkLibSetting
        {
            
            public const PcLinkLibVer Version = PcLinkLibVer.EndUser;
        }
}
