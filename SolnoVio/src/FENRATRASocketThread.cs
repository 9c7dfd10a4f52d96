using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.IO;
using System.Threading;
using System.Timers;

namespace SolnoVio
{
    class FENRATRASocketThread
    {
        private bool stopThread = false;
        private string scaleip = "1.1.1.1";
        private const int scaleport = 2000;
        private int timeout = 5000;
        private List<byte[]> data;
        /// <summary>
        /// This is the session header, sent before any record is sent, with one reply awaited.
        /// </summary>
        private byte[] headdata = new byte[11]
        {
             0xC0, 0x13, 0x00, 0x1D, 0xEE, 0x33, 0x01, 0x00, 0x00, 0x00, 0x01
        };
        /// <summary>
        /// This is the session trailer, sent after the last record only if the socket is still
        /// connected.
        /// </summary>
        private byte[] taildata = new byte[4]
        {
            0, 0, 0, 0
        };
        private string tag = "FENRATRASocketThread";

        public FENRATRASocketThread(string ipval, List<byte[]> bytes)
        {
            scaleip = ipval;
            data = bytes;
        }

        public void Run()
        {
            // An empty IP skips the run without error. Any other invalid address throws from
            // IPAddress.Parse.
            if (scaleip.Equals("")) return;
            bool connectResult = false;

            IPAddress hostIP = IPAddress.Parse(scaleip);
            IPEndPoint hostEndPoint = new IPEndPoint(hostIP, scaleport);

            System.Net.Sockets.Socket clientsocket = new System.Net.Sockets.Socket(hostIP.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            // It tries to connect up to three times, with a 3-second pause after each failure, so
            // a scale that cannot be reached blocks the call for about 9 seconds before it throws.
            for (int trytime = 0; trytime < 3; trytime++)
            {
                try
                {
                    clientsocket.Connect(hostEndPoint);
                    connectResult = true;
                    break;
                }
                catch (Exception e)
                {
                    MessageCenter.getInstance().Log(tag, "30--" + scaleip + " witn exception: " + e.Message);
                    Thread.Sleep(3000);
                    continue;
                }
                
            }

            if (!connectResult || !clientsocket.Connected)
            {
                MessageCenter.getInstance().Log(tag, "Connection failed to " + scaleip);
                clientsocket.Close();
                throw new Exception("Failed to connect to the Scale at " + scaleip);
            }

            //set timeout of received data
            clientsocket.ReceiveTimeout = timeout;

            clientsocket.Send(headdata);

            // If the header receives no reply within the 5-second ReceiveTimeout, or the scale
            // closes the connection, the socket is closed and the call throws, so no records are
            // sent and the trailer is skipped.
            try
            {
                byte[] bytes = new byte[1024];
                if (clientsocket.Receive(bytes) <= 0)
                {
                    throw new Exception("the connection was closed");
                }
            }
            catch(Exception e)
            {
                MessageCenter.getInstance().Log(tag, "no headdata response received, timeout " + e.Message);
                stopThread = true;
                clientsocket.Close();
                throw new Exception("No answer to the header from the Scale at " + scaleip + " due to " + e.Message);
            }

            MessageCenter.getInstance().Log(tag, "begin to send datas of " + data.Count);
            // The records are sent one at a time, and each waits for a reply before the next is
            // sent.
            for (int index = 0; index < data.Count && !stopThread; index++)
            {
                if (clientsocket.Connected)
                {
                    System.Timers.Timer receivedDataTimer = null;
                    try
                    {
                        // The timer runs alongside ReceiveTimeout. When it fires, the receive
                        // check throws, but it does not interrupt a Receive already in progress.
                        receivedDataTimer = new System.Timers.Timer(timeout);
                        receivedDataTimer.Elapsed += new ElapsedEventHandler(timeOutStop);
                        receivedDataTimer.AutoReset = false;
                        receivedDataTimer.Enabled = true;

                        clientsocket.Send(data[index]);
                        
                        byte[] bytes = new byte[1024];
                        // A reply of zero bytes means the peer has closed. That, a reply after
                        // the timer fired, or the receive timeout fails the record.
                        if (clientsocket.Receive(bytes) <= 0 || stopThread)
                        {
                            throw new Exception("no reply to the record in time");
                        }
                        receivedDataTimer.Stop();
                    }catch(Exception e)
                    {
                        // Any send or receive error, including a receive timeout, aborts the whole
                        // session without sending the trailer, and the socket is closed.
                        MessageCenter.getInstance().Log(tag, "Send data fail to " + scaleip + " ex: " + e.Message);
                        receivedDataTimer?.Dispose();
                        clientsocket.Close();
                        throw new Exception("Send data fail to " + scaleip + " due to " + e.Message);
                    }
                }
            }
            if(clientsocket.Connected)
                clientsocket.Send(taildata);
            else
                MessageCenter.getInstance().Log(tag, "Socket closed due to timeout");

            try
            {
                clientsocket.Close();
            }catch(Exception e)
            {
                MessageCenter.getInstance().Log(tag, "118--close socket exception " + e.Message);
                throw new Exception("Close socket exception for the Scale at " + scaleip + " due to " + e.Message);
            }
            
        }

        /// <summary>
        /// This runs on a thread-pool thread and only sets the flag that the send loop checks.
        /// </summary>
        public void timeOutStop(System.Object source, ElapsedEventArgs e)
        {
            stopThread = true;
            MessageCenter.getInstance().Log(tag, "Timeout to received data, set stop signal");
        }
    }
}
