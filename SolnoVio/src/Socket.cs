/*
 * Encodes a list of PluItems into scale records and sends them to the given IP. The sending runs
 * synchronously on the caller's thread through FENRATRASocketThread.Run. Connection and reply
 * failures reach the caller as exceptions from Run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Timers;

namespace SolnoVio
{
    public class Socket
    {
        public int RRUn = 100;

        public static void sendPlusToScale(string ip, List<PluItem> pluItems)
        {
            // An empty list returns before any connection is attempted.
            if (pluItems.Count < 1) return;
            List<byte[]> data = new List<byte[]>();
            for (int index=0;index< pluItems.Count; index++)
            {
                // Only the first record carries the batch lead bytes.
                if(index == 0)
                {
                    data.Add(FENRATRAScaleSystem.GetInstance().encodePluItem(pluItems[index], true));
                }
                else
                {
                    data.Add(FENRATRAScaleSystem.GetInstance().encodePluItem(pluItems[index]));
                }
            }
            FENRATRASocketThread fenraTraSocketThread = new FENRATRASocketThread(ip, data);
            fenraTraSocketThread.Run();
        }
    }
}
