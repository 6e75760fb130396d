/*
 * Phone kinds as bits that combine by OR; Home|Cell is 4097 and Work|Fax|Pref is 2054, while None,
 * zero, means no kind.
 */
using System;

namespace BRIRENEX.vFormats
{
    [Flags]
    public enum vPhoneTypes
    {
        None = 0,
        Home = 1,
        Work = 2,
        Pref = 4,
        BBS = 16,
        Modem = 32,
        Car = 64,
        ISDN = 128,
        PCS = 256,
        Text = 512,
        Voice = 1024,
        Fax = 2048,
        Cell = 4096,
        Video = 8192,
        Pager = 16384,
        TextPhone = 32768,
        iPhone = 65536,
        Msg = 131072,
    }   
}
