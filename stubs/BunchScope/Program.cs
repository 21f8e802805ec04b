// Plain stand-in for the PETRA bunch-scope server that 003_bunchCurrentVbNPlot reads: it serves
// /PETRA/BunchScope/Bunch-1 property BunchTrace.SCH through the tine stand-in, 80 Single values
// shaped like a bunch profile inside 0..10 that change from one call to the next.
using System;
using System.Threading;
using tine;

namespace BunchScope
{
	public static class Program
	{
		const int Samples = 80;
		static readonly Random noise = new Random();

		static int BunchHandler(string dev, string prp, TDataType dout, TDataType din, ushort acc, TEquipmentModule eqm)
		{
			if (eqm.GetPropertyId(prp) != 1)
				return tine.Error.PROP_NOT_DEFINED;
			if ((acc & (ushort)Access.Write) != 0)
				return tine.Error.BAD_ACCESS;
			return dout.PutData(Trace(), Samples, 0);
		}

		/// <summary>A Gaussian bunch whose height, position and width drift, with a little noise.</summary>
		static float[] Trace()
		{
			double height = 6 + 2 * noise.NextDouble();
			double centre = 38 + 4 * noise.NextDouble();
			double sigma = 6 + 2 * noise.NextDouble();
			float[] trace = new float[Samples];
			for (int i = 0; i < Samples; i++) {
				double v = 0.5 + height * Math.Exp(-(i - centre) * (i - centre) / (2 * sigma * sigma)) + 0.3 * noise.NextDouble();
				trace[i] = (float)Math.Min(10, v);
			}
			return trace;
		}

		/// <summary>Serves until the process is stopped.</summary>
		public static void Main()
		{
			TKernel.InitializeServer();
			new TEquipmentModule("", "BUNCHQM", 0, BunchHandler, null, null, 1000, null);
			TKernel.StartServices();
			Console.WriteLine("BunchScope serving /PETRA/BunchScope/Bunch-1 BunchTrace.SCH");
			Thread.Sleep(Timeout.Infinite);
		}
	}
}
