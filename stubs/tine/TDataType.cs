// Stand-in for the tine control-system library (see Types.cs).
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace tine
{
	/// <summary>
	/// A data container of one format: Single values, or structures held as their marshalled
	/// bytes with the structure's name as tag. A client's container keeps the caller's own array,
	/// which each reply fills.
	/// </summary>
	public class TDataType
	{
		DataFormat format;
		int length;
		string tag = "";
		int elementSize;
		float[] floats;
		byte[] bytes;
		readonly Array target;

		public TDataType(float[] data)
		{
			format = DataFormat.Float;
			floats = data;
			length = data.Length;
			target = data;
		}

		/// <summary>No data.</summary>
		public TDataType(IntPtr none)
		{
		}

		/// <summary>The caller's array of structures, tagged with the structure's name.</summary>
		internal TDataType(Array structures)
		{
			Type type = structures.GetType().GetElementType();
			SetFormat(DataFormat.BClass, structures.Length, type.Name, Marshal.SizeOf(type));
			target = structures;
			for (int i = 0; i < length; i++)
				StructToBytes(structures.GetValue(i), i);
		}

		/// <summary>An empty container of the given shape, as a server fills it.</summary>
		internal TDataType(DataFormat format, int length, string tag, int elementSize)
		{
			SetFormat(format, length, tag, elementSize);
		}

		void SetFormat(DataFormat format, int length, string tag, int elementSize)
		{
			this.format = format;
			this.length = length;
			this.tag = tag ?? "";
			this.elementSize = elementSize;
			floats = format == DataFormat.Float ? new float[length] : null;
			bytes = format == DataFormat.BClass ? new byte[length * elementSize] : null;
		}

		public int GetDataArrayLength() { return length; }
		public DataFormat GetDataFormat() { return format; }
		public string GetDataTag() { return tag; }

		public int SetDataArrayLength(int newLength)
		{
			if (newLength < 0 || newLength > length)
				return Error.INV_DATA_FORMAT;
			length = newLength;
			return Error.NONE;
		}

		/// <summary>Puts values start .. count-1 of one row of a 2-D array, as many as fit.</summary>
		public int PutData(float[,] data, int row, int count, int start)
		{
			if (format != DataFormat.Float)
				return Error.INV_DATA_FORMAT;
			int n = Math.Min(length, count - start);
			for (int i = 0; i < n; i++)
				floats[i] = data[row, start + i];
			return Error.NONE;
		}

		/// <summary>Puts values start .. length-1 of an array, as many as fit.</summary>
		public int PutData(float[] data, int dataLength, int start)
		{
			if (format != DataFormat.Float)
				return Error.INV_DATA_FORMAT;
			Array.Copy(data, start, floats, 0, Math.Min(length, dataLength - start));
			return Error.NONE;
		}

		/// <summary>Puts structures start .. length-1 of an array, as many as fit, tagged with their name.</summary>
		public int PutData<T>(T[] data, int dataLength, int start) where T : struct
		{
			if (format != DataFormat.BClass)
				return Error.INV_DATA_FORMAT;
			int n = Math.Min(length, dataLength - start);
			SetFormat(format, length, typeof(T).Name, Marshal.SizeOf(typeof(T)));
			for (int i = 0; i < n; i++)
				StructToBytes(data[start + i], i);
			return Error.NONE;
		}

		public int GetData(ref float value)
		{
			if (format != DataFormat.Float)
				return Error.INV_DATA_FORMAT;
			value = floats[0];
			return Error.NONE;
		}

		public int GetData<T>(ref T value) where T : struct
		{
			if (format != DataFormat.BClass || elementSize != Marshal.SizeOf(typeof(T)))
				return Error.INV_DATA_FORMAT;
			value = (T)BytesToStruct(typeof(T), 0);
			return Error.NONE;
		}

		void StructToBytes(object value, int index)
		{
			IntPtr p = Marshal.AllocHGlobal(elementSize);
			try {
				// Zeroed first: the marshaller may leave bytes after a string's end unwritten.
				Marshal.Copy(new byte[elementSize], 0, p, elementSize);
				Marshal.StructureToPtr(value, p, false);
				Marshal.Copy(p, bytes, index * elementSize, elementSize);
			}
			finally {
				Marshal.FreeHGlobal(p);
			}
		}

		object BytesToStruct(Type type, int index)
		{
			IntPtr p = Marshal.AllocHGlobal(elementSize);
			try {
				Marshal.Copy(bytes, index * elementSize, p, elementSize);
				return Marshal.PtrToStructure(p, type);
			}
			finally {
				Marshal.FreeHGlobal(p);
			}
		}

		/// <summary>Shape and data as they travel: format, length, tag, element size, payload.</summary>
		internal void Write(BinaryWriter w)
		{
			WriteShape(w);
			byte[] payload = new byte[format == DataFormat.Float ? length * 4 : format == DataFormat.BClass ? length * elementSize : 0];
			if (format == DataFormat.Float)
				Buffer.BlockCopy(floats, 0, payload, 0, payload.Length);
			else if (format == DataFormat.BClass)
				Array.Copy(bytes, payload, payload.Length);
			w.Write(payload.Length);
			w.Write(payload);
		}

		/// <summary>Writes only the shape, as a request for output data.</summary>
		internal void WriteShape(BinaryWriter w)
		{
			w.Write((byte)format);
			w.Write(length);
			w.Write(tag);
			w.Write(elementSize);
		}

		internal static TDataType Read(BinaryReader r)
		{
			TDataType d = new TDataType((DataFormat)r.ReadByte(), r.ReadInt32(), r.ReadString(), r.ReadInt32());
			byte[] payload = r.ReadBytes(r.ReadInt32());
			if (d.format == DataFormat.Float)
				Buffer.BlockCopy(payload, 0, d.floats, 0, Math.Min(payload.Length, d.length * 4));
			else if (d.format == DataFormat.BClass)
				Array.Copy(payload, d.bytes, Math.Min(payload.Length, d.bytes.Length));
			return d;
		}

		/// <summary>Copies a reply into the caller's own array; the reply must match its format.</summary>
		internal int CopyFrom(TDataType reply)
		{
			if (target == null)
				return Error.NONE;
			if (reply.format != format || (format == DataFormat.BClass && (reply.tag != tag || reply.elementSize != elementSize)))
				return reply.format == format ? Error.INV_DATA_TAG : Error.INV_DATA_FORMAT;
			int n = Math.Min(length, reply.length);
			if (format == DataFormat.Float)
				Array.Copy(reply.floats, floats, n);
			else
				for (int i = 0; i < n; i++)
					target.SetValue(reply.BytesToStruct(target.GetType().GetElementType(), i), i);
			return Error.NONE;
		}
	}
}
