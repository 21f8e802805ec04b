// Stand-in for the tine control-system library, which this machine can't have: only the members
// that 001_vbSineServer and 003_bunchCurrentVbNPlot call, doing the real work over loopback.
namespace tine
{
	/// <summary>Completion codes; a handler returns one of them, a link reports one.</summary>
	public static class Error
	{
		public const int NONE = 0;
		public const int BAD_ACCESS = 1;
		public const int INV_DATA_FORMAT = 2;
		public const int INV_DATA_TAG = 3;
		public const int PROP_NOT_DEFINED = 4;
		public const int ILLEGAL_DEVICE = 5;
		public const int HOST_NOT_FOUND = 6;
		public const int LINK_ERROR = 7;
		public const int SERVER_ERROR = 8;
	}

	[System.Flags]
	public enum Access : ushort
	{
		Read = 1,
		Write = 2
	}

	public enum DataFormat : byte
	{
		Null = 0,
		Float = 1,
		BClass = 2
	}

	/// <summary>
	/// Tags an array of structures so that clients can read it. Here every structure travels
	/// tagged with its name already (see TDataType), so there is nothing more to keep.
	/// </summary>
	public class TTaggedStruct
	{
		public TTaggedStruct(System.Array structures)
		{
		}
	}
}
