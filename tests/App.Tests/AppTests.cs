// Runs App.Main as a user does, with Enter supplied, and reads what it prints.
using Xunit;

public class AppTests
{
	[Fact]
	public void MainPassesItsModelToTheDriverAndSimulates()
	{
		var output = new StringWriter();
		var (oldIn, oldOut) = (Console.In, Console.Out);
		Console.SetIn(new StringReader(""));
		Console.SetOut(output);
		try { App.Main(new string[0]); }
		finally { Console.SetIn(oldIn); Console.SetOut(oldOut); }
		var lines = output.ToString().Replace("\r", "").Split('\n');
		Assert.Equal("Model:       34411A", lines[4]);
		Assert.Equal(new[] { "Takes measurement with Instrument only", "Done - Press Enter to Exit", "" }, lines.Skip(7));
	}
}
