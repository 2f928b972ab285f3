/*
 * Internal enum with two members, EndUser (0) and Engineer (1).
 */
namespace TeldaLor.BLE_PcLink.Config
{
    enum PcLinkLibVer
    {
        EndUser,
        Engineer
    }
}
