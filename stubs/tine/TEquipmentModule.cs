// Stand-in for the tine control-system library (see Types.cs).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace tine
{
	/// <summary>
	/// A server's equipment module. Its names come from the exports file beside the program that
	/// holds the handler, wherever a host loads it from (exports.txt: CONTEXT, SERVER, MODULE,
	/// PROPERTIES and DEVICES lines of the form KEY=a,b,c): property ids are 1, 2, 3, ... and
	/// device numbers 0, 1, ... in file order.
	/// </summary>
	public class TEquipmentModule
	{
		public delegate int CallHandler(string dev, string prp, TDataType dout, TDataType din, ushort acc, TEquipmentModule eqm);
		public delegate void FcnDispatch();

		internal const string ExportsFile = "exports.txt";

		internal readonly string Context, Server, Module;
		readonly List<string> properties, devices;
		readonly CallHandler handler;
		internal readonly FcnDispatch Init, Background, Exit;
		internal readonly int BackgroundInterval;
		internal readonly object Lock = new object();

		public TEquipmentModule(string exportName, string localName, int n, CallHandler handler,
			FcnDispatch init, FcnDispatch background, int backgroundInterval, FcnDispatch exit)
		{
			Dictionary<string, string> exports = File.ReadAllLines(Path.Combine(Path.GetDirectoryName(handler.Method.Module.Assembly.Location), ExportsFile))
				.Where(l => l.Contains("=") && !l.StartsWith("#"))
				.ToDictionary(l => l.Substring(0, l.IndexOf('=')).Trim(), l => l.Substring(l.IndexOf('=') + 1).Trim());
			Context = exports["CONTEXT"];
			Server = string.IsNullOrEmpty(exportName) ? exports["SERVER"] : exportName;
			Module = localName;
			properties = exports["PROPERTIES"].Split(',').Select(s => s.Trim()).ToList();
			devices = exports["DEVICES"].Split(',').Select(s => s.Trim()).ToList();
			this.handler = handler;
			Init = init;
			Background = background;
			BackgroundInterval = backgroundInterval;
			Exit = exit;
			TKernel.Register(this);
		}

		/// <summary>The device's number, or -1 for a device the exports file doesn't list.</summary>
		public int GetDeviceNumber(string dev, string prp)
		{
			return devices.IndexOf(dev);
		}

		/// <summary>The property's id, or -1 for a property the exports file doesn't list.</summary>
		public int GetPropertyId(string prp)
		{
			int i = properties.IndexOf(prp);
			return i < 0 ? -1 : i + 1;
		}

		/// <summary>Serves one request as the server does: the handler, under the module's lock.</summary>
		internal int Call(string dev, string prp, TDataType dout, TDataType din, ushort acc)
		{
			if (GetDeviceNumber(dev, prp) < 0)
				return Error.ILLEGAL_DEVICE;
			lock (Lock)
				return handler(dev, prp, dout, din, acc, this);
		}
	}
}
