// Stand-in for the smart card device: a virtual TCOS smart card. It plugs into pcscd through the vpcd reader driver
// (Debian's vsmartcard-vpcd) by speaking vpcd's socket protocol, and answers ISO 7816-4 commands from an in-memory
// file tree loaded from a card data file (*.card beside it). Not the real card: only what the project's code uses.
//
// Usage: VirtualCard <card file> <port>   (35963 = reader "Virtual PCD 00 00", 35964 = "Virtual PCD 00 01")
//
// vpcd protocol: TCP to pcscd's vpcd port; connecting inserts the card, closing removes it. Every message in both
// directions is a 2-byte big-endian length and the payload. From vpcd, a 1-byte payload is a control code
// (0 power off, 1 power on, 2 reset, 4 send the ATR); a longer one is a command APDU, answered with the response APDU.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace VirtualCard
{
    static class Program
    {
        static int Main(string[] args)
        {
            Card card = new Card(args[0]);
            int port = int.Parse(args[1]);
            Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            // A card started before pcscd is inserted once pcscd listens.
            while (true)
            {
                try
                {
                    socket.Connect(IPAddress.Loopback, port);
                    break;
                }
                catch (SocketException)
                {
                    Thread.Sleep(100);
                }
            }
            Console.WriteLine("inserted into port " + port);
            byte[] message;
            while ((message = Receive(socket)) != null)
            {
                if (message.Length == 1)
                {
                    Console.WriteLine("control " + message[0]);
                    if (message[0] == 4)
                        Send(socket, card.Atr);
                    else
                        card.Reset();
                }
                else
                {
                    byte[] response = card.Process(message);
                    Console.WriteLine("> " + Convert.ToHexString(message) + "\n< " + Convert.ToHexString(response));
                    Send(socket, response);
                }
            }
            // pcscd closed the connection: the reader is gone.
            Console.WriteLine("removed");
            return 0;
        }

        /// <summary>
        /// One message, or null when vpcd has closed the connection.
        /// </summary>
        static byte[] Receive(Socket socket)
        {
            byte[] length = ReceiveExactly(socket, 2);
            return length == null ? null : ReceiveExactly(socket, length[0] << 8 | length[1]);
        }

        static byte[] ReceiveExactly(Socket socket, int count)
        {
            byte[] buffer = new byte[count];
            for (int received = 0; received < count;)
            {
                // vpcd sends the length and the payload in two writes; without TCP_QUICKACK the delayed ACK
                // costs about 50 ms per APDU.
                socket.SetRawSocketOption(6, 12, BitConverter.GetBytes(1));
                int n = socket.Receive(buffer, received, count - received, SocketFlags.None);
                if (n == 0)
                    return null;
                received += n;
            }
            return buffer;
        }

        static void Send(Socket socket, byte[] payload)
        {
            byte[] message = new byte[payload.Length + 2];
            message[0] = (byte)(payload.Length >> 8);
            message[1] = (byte)payload.Length;
            payload.CopyTo(message, 2);
            socket.Send(message);
        }
    }
}
