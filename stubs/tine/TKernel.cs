// Stand-in for the tine control-system library (see Types.cs).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace tine
{
	/// <summary>
	/// The server side: runs each module's init, background and exit functions, and serves
	/// requests on a loopback port that it writes to the registry folder (see Registry).
	/// </summary>
	public static class TKernel
	{
		static readonly List<TEquipmentModule> modules = new List<TEquipmentModule>();
		static readonly List<Timer> timers = new List<Timer>();
		static TcpListener listener;
		static readonly List<string> registered = new List<string>();

		public static void InitializeServer()
		{
		}

		internal static void Register(TEquipmentModule eqm)
		{
			lock (modules)
				modules.Add(eqm);
		}

		internal static TEquipmentModule Find(string context, string server)
		{
			lock (modules)
				return modules.Find(m => m.Context == context && m.Server == server);
		}

		public static void StartServices()
		{
			foreach (TEquipmentModule eqm in modules.ToArray()) {
				lock (eqm.Lock)
					eqm.Init?.Invoke();
				if (eqm.Background != null)
					timers.Add(new Timer(_ => { lock (eqm.Lock) eqm.Background(); }, null, eqm.BackgroundInterval, eqm.BackgroundInterval));
			}
			if (listener == null) {
				listener = new TcpListener(IPAddress.Loopback, 0);
				listener.Start();
				new Thread(Accept) { IsBackground = true }.Start();
				AppDomain.CurrentDomain.ProcessExit += (s, e) => StopServices();
			}
			int port = ((IPEndPoint)listener.LocalEndpoint).Port;
			foreach (TEquipmentModule eqm in modules.ToArray()) {
				string file = Registry.FileOf(eqm.Context, eqm.Server);
				File.WriteAllText(file, port.ToString());
				registered.Add(file);
			}
		}

		/// <summary>Runs when the process ends: each module's exit function, and the registry entries go.</summary>
		internal static void StopServices()
		{
			foreach (Timer t in timers)
				t.Dispose();
			timers.Clear();
			foreach (TEquipmentModule eqm in modules.ToArray())
				lock (eqm.Lock)
					eqm.Exit?.Invoke();
			foreach (string file in registered)
				File.Delete(file);
			registered.Clear();
		}

		static void Accept()
		{
			while (true) {
				TcpClient client = listener.AcceptTcpClient();
				new Thread(() => Serve(client)) { IsBackground = true }.Start();
			}
		}

		/// <summary>One connection: requests until the client closes it.</summary>
		static void Serve(TcpClient client)
		{
			using (client)
			using (NetworkStream stream = client.GetStream()) {
				BinaryReader r = new BinaryReader(stream);
				BinaryWriter w = new BinaryWriter(stream);
				try {
					while (true) {
						string[] name = Registry.Split(r.ReadString());
						string property = r.ReadString();
						ushort access = r.ReadUInt16();
						TDataType dout = TDataType.Read(r);
						TDataType din = TDataType.Read(r);
						TEquipmentModule eqm = name == null ? null : Find(name[0], name[1]);
						int code;
						try {
							code = eqm == null ? Error.ILLEGAL_DEVICE : eqm.Call(name[2], property, dout, din, access);
						}
						catch (Exception) {
							code = Error.SERVER_ERROR;
						}
						w.Write(code);
						dout.Write(w);
						w.Flush();
					}
				}
				catch (EndOfStreamException) {
				}
				catch (IOException) {
				}
			}
		}
	}

	/// <summary>
	/// Where clients find running servers: one file per /CONTEXT/SERVER holding its port, in the
	/// folder that the environment variable TINE_REGISTRY names (default: tine-registry in the
	/// temp folder).
	/// </summary>
	internal static class Registry
	{
		internal static string FileOf(string context, string server)
		{
			string dir = Environment.GetEnvironmentVariable("TINE_REGISTRY");
			if (string.IsNullOrEmpty(dir))
				dir = Path.Combine(Path.GetTempPath(), "tine-registry");
			Directory.CreateDirectory(dir);
			return Path.Combine(dir, context + "_" + server);
		}

		/// <summary>"/CONTEXT/SERVER/DEVICE" as its three names, or null.</summary>
		internal static string[] Split(string device)
		{
			string[] parts = device.Split(new[] { '/' }, 4);
			return parts.Length == 4 && parts[0] == "" ? new[] { parts[1], parts[2], parts[3] } : null;
		}
	}
}
