// Stand-in for the tine control-system library (see Types.cs).
using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace tine
{
	/// <summary>
	/// A client link: sends its request at once and then every interval, copies each reply into
	/// the caller's output array and calls the callback, off the UI thread.
	/// </summary>
	public class TLink
	{
		public delegate void TLinkCallback(TLink link);

		static int lastId = -1;
		internal int LinkId = -1;
		/// <summary>The completion code of the last reply.</summary>
		internal int LinkStatus = Error.LINK_ERROR;

		public TLink()
		{
		}

		/// <summary>Returns the link id (0 or more), or a negative error when the server can't be found.</summary>
		public int Attach(string device, string property, TDataType dout, TDataType din, ushort access,
			int interval, TLinkCallback callback, int mode, int n, IntPtr reference)
		{
			string[] name = Registry.Split(device);
			if (name == null)
				return -Error.ILLEGAL_DEVICE;
			string file = Registry.FileOf(name[0], name[1]);
			if (!File.Exists(file))
				return -Error.HOST_NOT_FOUND;
			TcpClient client;
			try {
				client = new TcpClient("localhost", int.Parse(File.ReadAllText(file).Trim()));
			}
			catch (SocketException) {
				return -Error.HOST_NOT_FOUND;
			}
			LinkId = Interlocked.Increment(ref lastId);
			new Thread(() => Run(client, device, property, dout, din, access, interval, callback)) { IsBackground = true }.Start();
			return LinkId;
		}

		void Run(TcpClient client, string device, string property, TDataType dout, TDataType din, ushort access,
			int interval, TLinkCallback callback)
		{
			using (client)
			using (NetworkStream stream = client.GetStream()) {
				BinaryReader r = new BinaryReader(stream);
				BinaryWriter w = new BinaryWriter(stream);
				try {
					while (true) {
						w.Write(device);
						w.Write(property);
						w.Write(access);
						dout.WriteShape(w);
						w.Write(0);
						din.Write(w);
						w.Flush();
						int code = r.ReadInt32();
						TDataType reply = TDataType.Read(r);
						LinkStatus = code != Error.NONE ? code : dout.CopyFrom(reply);
						callback?.Invoke(this);
						Thread.Sleep(interval);
					}
				}
				catch (IOException) {
					LinkStatus = Error.LINK_ERROR;
					callback?.Invoke(this);
				}
			}
		}
	}
}
