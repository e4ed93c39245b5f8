/*
 * Connects to a 34410-family multimeter through the IVI-COM driver, prints its identity strings,
 * and sets up a fast DC voltage acquisition on an external rising-edge trigger, with 1000 of 2000
 * samples taken before the trigger. After Initiate it polls the reading count, fetches the buffer
 * and prints ten readings on each side of the trigger point. Close runs after the try block
 * whether or not a driver call threw.
 */
using System;
using Agilent.Agilent34410.Interop;


public class App
{
	[STAThread]
	static public void Main(string[] args)
	{
		// Declare objects, Using Visual Studio .NET 2008 and Interop
		Agilent34410 instr = new Agilent34410Class();

		try
		{
			// Specify instrument resource string in the call to Initialize().
			string instrConfig = "Cache=false, InterchangeCheck=false, QueryInstrStatus=true, RangeCheck=true, RecordCoercions=false, Simulate=true";
			string driverSetup = "DriverSetup= Model= 34411A";

			// The option string sets Simulate=true, so the later Simulate check takes the
			// message-only branch unless that option is changed.
			instr.Initialize("TCPIP0::dmm-host.example::inst0::INSTR", false, true, instrConfig + "," + driverSetup);
			System.Console.WriteLine("  Driver Initialized");

			Console.WriteLine("Revision:    {0}", instr.Identity.Revision);
			Console.WriteLine("Vendor:      {0}", instr.Identity.Vendor);
			Console.WriteLine("Description: {0}", instr.Identity.Description);
			Console.WriteLine("Model:       {0}", instr.Identity.InstrumentModel);
			Console.WriteLine("FirmwareRev: {0}\n", instr.Identity.InstrumentFirmwareRevision);


			// Configure Meter
			instr.Voltage.DCVoltage.Configure(1.0f, Agilent34410ResolutionEnum.Agilent34410ResolutionEnum34410Digits);
			instr.Voltage.DCVoltage.AutoZero = Agilent34410AutoZeroEnum.Agilent34410AutoZeroEnumOnce;  // Do min. one "once" auto-zero at initialization
			// At 0.01 power-line cycles per reading, resolution is traded for speed, so the
			// samples cover a short window around the trigger.
			instr.Voltage.DCVoltage.NPLC = .01;

			// Set up for a pre-trigger
			instr.Trigger.TriggerSource = Agilent34410TriggerSourceEnum.Agilent34410TriggerSourceExternal;
			instr.Trigger.TriggerCount = 1;
			instr.Trigger.TriggerLevel = 0.80;
			instr.Trigger.TriggerSlope = Agilent34410TriggerSlopeEnum.Agilent34410TriggerSlopeEnumPositive;
			instr.Trigger.TriggerDelay = 0;

			// Configure the samples taken around the trigger
			instr.Trigger.SampleCount = 2000;
			// Of the 2000 samples, 1000 come from before the trigger edge, so the trigger falls at
			// the midpoint of the fetched data.
			instr.Trigger.PreTriggerCount = 1000;  //Pre-Trigger buffer size

			// Set up to return 32-bit values for measurements
			instr.DataFormat.DataFormat = Agilent34410DataFormatEnum.Agilent34410DataFormatPackedSingle;

			// Start the acquisition
			instr.Measurement.Initiate();

			if (!instr.DriverOperation.Simulate){
				int readingCount=0;
			    // Spins until the instrument reports at least 1000 stored readings.
			    while (readingCount<1000){
			     	readingCount=instr.Measurement.ReadingCount[Agilent34410MemoryTypeEnum.Agilent34410MemoryTypeMinimum];
			    }

			    Double[] measurements = instr.Measurement.Fetch();

			    int lastElement = measurements.GetUpperBound(0);
			    int firstElement = 0;
			    int startElement = 0;
			    // With a full 2000-reading buffer, lastElement is 1999 and firstElement is 1000,
			    // the first post-trigger sample.
			    firstElement=lastElement-999;  //Gather data points 1000 previous on up to last data point

			    // Steps back ten samples, clamped at index 0; with 2000 readings, indexes 990 to
			    // 999 print as pre-trigger and 1000 to 1009 as post-trigger.
			    if (firstElement > 9) {
			        startElement = firstElement - 10;  // Last 10 pre-trigger points
			    } else {
			        startElement = 0;
			    }

			    Console.WriteLine("\n----Last few pre-trigger readings follow:");
			    for(int x=startElement ; x<firstElement ; x++) {
			       	Console.WriteLine("Array index: {0} = {1}", x , measurements[x]);
			    }

			    Console.WriteLine("----First 10 Post-Trigger readings follow:");
			    for(int x=firstElement ; x<(firstElement+10) ; x++)  {
			        Console.WriteLine("Array index: {0} = {1}", x , measurements[x]);
			    }
			    Console.WriteLine("\nNote that the trigger level may have been satisfied earlier\nor later in the data than expected, but should be within\n1% of range (0.01 V on 1 Volt range).");
			}
			else {
				Console.WriteLine("Takes measurement with Instrument only");
			}
		}
		catch(Exception ex)
		{
		  // Any driver exception, including a failed Initialize, is printed here, and execution
		  // still reaches Close.
		  System.Console.WriteLine(ex.Message);
		}

		instr.Close();

		Console.WriteLine("Done - Press Enter to Exit");
		Console.ReadLine();
	}

}
