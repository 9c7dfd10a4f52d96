/*
 * Runs sendPlusToScale against fake scales that listen on loopback port 2000 and checks the bytes
 * they receive. The expected stream is an 11-byte header frame, then one frame per record, then a
 * four-zero trailer; only the first record carries a six-byte prefix. Listen starts its listener
 * before the send and stores whatever each Receive returns as one frame, answering 0x06 when
 * asked. The other tests check that nothing connects for an empty list or IP, that a missing
 * answer or an early close throws with the IP in the message, and where prices and an unset group
 * number land in a record.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using SolnoVio;
using Xunit;

namespace SolnoVio.Tests
{
    // Each test that listens takes a loopback address of its own, so none collide on port 2000.
    public class SocketTests
    {
        /// <summary>
        /// Listens on ip:2000 for one session and returns every frame it read, answering each
        /// frame while answer is true.
        /// </summary>
        private static Task<List<byte[]>> Listen(string ip, bool answer = true)
        {
            // The listener is started synchronously, before the Task and before the caller sends,
            // so the sender's connect always finds a listening socket.
            var listener = new TcpListener(IPAddress.Parse(ip), 2000);
            listener.Start();
            return Task.Run(() =>
            {
                var frames = new List<byte[]>();
                using (var client = listener.AcceptSocket())
                {
                    // If the sender stops sending without closing, Receive throws after 15 seconds
                    // and the catch below ends the session, so Result never blocks for longer than
                    // that per read.
                    client.ReceiveTimeout = 15000;
                    var buffer = new byte[65536];
                    int read;
                    try
                    {
                        while ((read = client.Receive(buffer)) > 0)
                        {
                            // One Receive becomes one frame, so the frame counts asserted below
                            // rely on each message from the sender arriving in a single read of at
                            // most 65536 bytes.
                            frames.Add(buffer.Take(read).ToArray());
                            if (answer) client.Send(new byte[] { 0x06 });
                        }
                    }
                    catch (SocketException)
                    {
                        // The library closes right after the trailer, before reading its answer.
                    }
                }
                listener.Stop();
                return frames;
            });
        }

        private static PluItem Item(int pluno, string name, string price)
        {
            return new PluItem
            {
                PLUNO = pluno, ITEMCODE = "00042", BLCNO = "", GRPNO = 5, TXNO = 1, STATUS = 124, WTUNIT = 0,
                SLPRC = price, LFMT = 17, BCDTYP = 0, BCDFMT = 0, TARE = 0, QTY = 1, VDAY = 0, SDAY = 0, STIM = 0,
                PDAY = 1, PTIM = 0, TRACESOURCE = 0, TRCGRP = 0, TAGNO = 0, PLUFONT = 1, INGREFONT = 1, DSCFONT = 1,
                PLUNAME = name
            };
        }

        /// <summary>
        /// Naive search that returns the first index at which part occurs in data, or -1 when it
        /// never does.
        /// </summary>
        private static int IndexOf(byte[] data, byte[] part)
        {
            for (int i = 0; i + part.Length <= data.Length; i++)
                if (data.Skip(i).Take(part.Length).SequenceEqual(part)) return i;
            return -1;
        }

        [Fact]
        public void SendsHeaderRecordsAndTrailer()
        {
            var frames = Listen("127.0.0.2");
            Socket.sendPlusToScale("127.0.0.2", new List<PluItem> { Item(1234, "سیب", "12.50"), Item(7, "Pear", "1250") });
            // Result blocks until the fake scale's session ends, when the sender closes or a read
            // times out.
            var got = frames.Result;

            Assert.Equal(4, got.Count);
            Assert.Equal(new byte[] { 0xC0, 0x13, 0x00, 0x1D, 0xEE, 0x33, 0x01, 0x00, 0x00, 0x00, 0x01 }, got[0]);
            Assert.Equal(new byte[] { 0, 0, 0, 0 }, got[3]);

            byte[] first = got[1];
            Assert.Equal(new byte[] { 0xC5, 0x25, 0x1D, 0xEE, 0x33, 0x01 }, first.Take(6).ToArray());
            Assert.Equal(new byte[] { 0x00, 0x00, 0x12, 0x34 }, first.Skip(6).Take(4).ToArray());
            // The size is read low byte first from the two bytes after the prefix and PLUNO. It
            // equals the length minus 12 (six prefix bytes, four PLUNO bytes, two size bytes),
            // because the size is computed before its own bytes are inserted.
            int size = first[10] | (first[11] << 8);
            Assert.Equal(first.Length - 12, size);
            // PLUNO, size, GRPNO, TXNO, BLCNO, STATUS and WTUNIT come before the price.
            Assert.Equal(new byte[] { 2, 0x00, 0x00, 0x12, 0x50 }, first.Skip(26).Take(5).ToArray());
            byte[] name = Encoding.UTF8.GetBytes("سیب");
            // The name is searched as a text field: font byte 1 from PLUFONT, then the UTF-8
            // length (three Arabic letters of two bytes each give 6), then the bytes.
            Assert.True(IndexOf(first, new byte[] { 1, (byte)name.Length }.Concat(name).ToArray()) > 0);

            byte[] second = got[2];
            // The second record has no six-byte prefix, so PLUNO 7 packs to 00 00 00 07 at its
            // start.
            Assert.Equal(new byte[] { 0x00, 0x00, 0x00, 0x07 }, second.Take(4).ToArray());
            // The name is two UTF-8 bytes shorter.
            Assert.Equal(first.Length - 6 - 2, second.Length);
        }

        [Fact]
        public void EmptyListOrEmptyIpSendsNothing()
        {
            var listener = new TcpListener(IPAddress.Parse("127.0.0.4"), 2000);
            listener.Start();
            Socket.sendPlusToScale("127.0.0.4", new List<PluItem>());
            Socket.sendPlusToScale("", new List<PluItem> { Item(1, "A", "1") });
            // sendPlusToScale returns before this check, so any connection it had made would
            // already be queued; Pending being false means neither call tried to connect.
            Assert.False(listener.Pending());
            listener.Stop();
        }

        [Fact]
        public void NoAnswerToHeaderSendsNoRecordAndThrows()
        {
            var frames = Listen("127.0.0.6", answer: false);
            // Assert.Throws requires exactly Exception, not a subclass. Single then checks that
            // the 11-byte header was the only frame the silent scale ever read.
            Assert.Throws<Exception>(() => Socket.sendPlusToScale("127.0.0.6", new List<PluItem> { Item(1, "A", "1") }));
            Assert.Equal(11, frames.Result.Single().Length);
        }

        [Theory]
        [InlineData("127.0.0.8", 0)]
        [InlineData("127.0.0.9", 1)]
        public void ScaleClosingAfterHeaderOrRecordThrows(string ip, int answered)
        {
            var listener = new TcpListener(IPAddress.Parse(ip), 2000);
            listener.Start();
            // With answered 0 the scale reads the header and closes; with 1 it answers the header,
            // reads the first record and closes without answering it.
            var scale = Task.Run(() =>
            {
                using (var client = listener.AcceptSocket())
                {
                    var buffer = new byte[65536];
                    for (int i = 0; i < answered; i++)
                    {
                        client.Receive(buffer);
                        client.Send(new byte[] { 0x06 });
                    }
                    client.Receive(buffer);
                }
                listener.Stop();
            });
            var send = Task.Run(() => Socket.sendPlusToScale(ip, new List<PluItem> { Item(1, "A", "1"), Item(2, "B", "2") }));
            // Wait wraps the sender's exception in an AggregateException; if the sender were still
            // running after 15 seconds, Wait would return false and this assertion would fail.
            var error = Assert.Throws<AggregateException>(() => send.Wait(15000));
            Assert.Contains(ip, error.InnerException.Message);
            scale.Wait();
        }

        [Fact]
        public void UnreachableScaleThrowsAfterThreeTries()
        {
            var watch = Stopwatch.StartNew();
            var error = Assert.Throws<Exception>(() => Socket.sendPlusToScale("127.0.0.5", new List<PluItem> { Item(1, "A", "1") }));
            Assert.Contains("127.0.0.5", error.Message);
            Assert.InRange(watch.Elapsed.TotalSeconds, 8, 20);
        }

        [Fact]
        public void FieldEncodingsInTheRecord()
        {
            var wide = Item(1, "A", "123456789");
            var unset = Item(1, "A", "1.5");
            unset.GRPNO = -1;
            var frames = Listen("127.0.0.7");
            Socket.sendPlusToScale("127.0.0.7", new List<PluItem> { Item(1, "A", "1.5"), Item(1, "A", "15"), wide, unset });
            var got = frames.Result;
            // Only the first record has the six-byte prefix, so it is stripped to make the offsets
            // of all four records match.
            byte[] point = got[1].Skip(6).ToArray(), plain = got[2], nine = got[3], unsetGroup = got[4];

            // Offset 20 is PLUNO 4 + size 2 + GRPNO 4 + TXNO 4 + empty BLCNO 1 + STATUS 4 + WTUNIT
            // 1. "1.5" gives one decimal place and the digits 15 packed as 00 00 00 15.
            Assert.Equal(new byte[] { 1, 0, 0, 0, 0x15 }, point.Skip(20).Take(5).ToArray());
            Assert.Equal(new byte[] { 0, 0, 0, 0, 0x15 }, plain.Skip(20).Take(5).ToArray());
            // More than eight digits drops the price field. An unset GRPNO of -1 packs as
            // 00 00 00 FF and keeps the record's length.
            Assert.Equal(plain.Length - 5, nine.Length);
            Assert.Equal(point.Length, unsetGroup.Length);
            Assert.Equal(new byte[] { 0, 0, 0, 0xFF }, unsetGroup.Skip(6).Take(4).ToArray());
        }
    }
}
