/*
 * Runs NStart.exe under Mono in a fresh temporary folder per test, with HOME and the machine
 * registry moved into that folder, then checks what it leaves behind. Each test copies the needed
 * files into the app folder and seeds registry keys as values.xml files. It then runs the launcher
 * and inspects regi.txt, the copied keys and the installer's log. A run counts as showing an error
 * when the launcher is still running at the timeout and has to be killed. xUnit builds a new
 * instance for each test, so the constructor creates the folders and Dispose deletes the whole
 * root.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace NStart.Tests
{
	/// <summary>
	/// Runs NStart.exe under Mono as its user starts it, with HOME and the machine registry in
	/// a folder of the test's own.
	/// </summary>
	public class LauncherTests : IDisposable
	{
		const string Readme = "初めにお読み下さい.txt";
		const string Installer = "インストール(初回インストール用).exe";
		/// <summary>
		/// The Guid in "N" format is 32 hex digits with no hyphens, so parallel or repeated runs
		/// never share a root.
		/// </summary>
		readonly string root = Path.Combine(Path.GetTempPath(), "nstart-" + Guid.NewGuid().ToString("N"));
		string App => Path.Combine(root, "app");
		string Home => Path.Combine(root, "home");
		/// <summary>
		/// The test expects the launcher to use this folder under HOME/.config, because RunLauncher
		/// removes XDG_CONFIG_HOME.
		/// </summary>
		string InstallFolder => Path.Combine(Home, ".config", "Cylavio", "野球簿");
		string Regi => Path.Combine(InstallFolder, "regi.txt");
		string InstallerLog => Path.Combine(App, "installer.log");

		public LauncherTests()
		{
			Directory.CreateDirectory(App);
			Directory.CreateDirectory(Home);
		}

		public void Dispose() => Directory.Delete(root, true);

		/// <summary>
		/// Copies from the test's output folder, so both files must be deployed beside the test
		/// assembly.
		/// </summary>
		void CopyToApp(string name) => File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(App, name));

		/// <summary>Writes a key the way Mono's registry keeps it: a values.xml in the key's folder.</summary>
		void WriteKey(string hive, string key, params string[] nameTypeValue)
		{
			// CurrentUser keys go under HOME/.mono/registry; other hives go under root/machine,
			// matching MONO_REGISTRY_PATH in RunLauncher. The key folder is lowercased.
			string folder = Path.Combine(hive == "CurrentUser" ? Path.Combine(Home, ".mono", "registry", hive) : Path.Combine(root, "machine", hive), key.ToLowerInvariant());
			Directory.CreateDirectory(folder);
			string xml = "<values>";
			// Takes the values as name, type, value triples; a length that is not a multiple of
			// three throws. Values are inserted unescaped, so they must not contain XML markup
			// characters.
			for (int i = 0; i < nameTypeValue.Length; i += 3)
				xml += $"<value name=\"{nameTypeValue[i]}\" type=\"{nameTypeValue[i + 1]}\">{nameTypeValue[i + 2]}</value>";
			File.WriteAllText(Path.Combine(folder, "values.xml"), xml + "</values>");
		}

		/// <summary>
		/// Reads only CurrentUser and does not lowercase, so callers pass keys already in
		/// lowercase.
		/// </summary>
		string ReadKey(string key) => File.ReadAllText(Path.Combine(Home, ".mono", "registry", "CurrentUser", key, "values.xml"));

		/// <summary>Starts the launcher from the app folder; returns true when it ended by itself
		/// within the time, false when it still waited (an error box) and was ended.</summary>
		bool RunLauncher(int milliseconds = 30000)
		{
			// Quotes the path so that spaces in the test's base directory survive argument
			// parsing.
			var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NStart.exe") + "\"")
			{
				WorkingDirectory = App,
				UseShellExecute = false,
			};
			info.EnvironmentVariables["HOME"] = Home;
			info.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(root, "machine");
			// With MONO_IOMAP set to all, Mono matches paths case-insensitively, as on Windows.
			info.EnvironmentVariables["MONO_IOMAP"] = "all";
			info.EnvironmentVariables.Remove("XDG_CONFIG_HOME");
			using (var process = Process.Start(info))
			{
				// After a timeout the process is killed and awaited, so it has ended before
				// Dispose deletes the folder.
				if (process.WaitForExit(milliseconds))
					return true;
				process.Kill();
				process.WaitForExit();
				return false;
			}
		}

		/// <summary>The installer stand-in may still be starting when the launcher ends: waits for its log.</summary>
		bool InstallerStarted()
		{
			// Polls up to 100 times at 100 ms each, about ten seconds, before giving up.
			for (int i = 0; i < 100 && !File.Exists(InstallerLog); i++)
				System.Threading.Thread.Sleep(100);
			return File.Exists(InstallerLog);
		}

		[Fact]
		public void WithoutEarlierInstallOnlyTheInstallerStarts()
		{
			CopyToApp(Readme);
			CopyToApp(Installer);
			Assert.True(RunLauncher());
			Assert.True(InstallerStarted());
			// Without an earlier install the launcher must create no settings folder at all.
			Assert.False(Directory.Exists(Path.Combine(Home, ".config", "Cylavio")));
		}

		[Fact]
		public void EarlierInstallCopiesKeysAndWritesSettingsInOrder()
		{
			CopyToApp(Readme);
			CopyToApp(Installer);
			Directory.CreateDirectory(InstallFolder);
			WriteKey("LocalMachine", @"software/dortanix/野球簿", "key", "string", "K-123");
			WriteKey("LocalMachine", @"software/dortanix/野球簿net接続ツール", "Path", "string", "/opt/net");
			WriteKey("CurrentUser", @"software/dortanix/野球簿", "ABC", "int", "7", "ComB", "string", "4.0", "Hteam", "string", "巨人", "Set", "string", "S1", "Vteam", "string", "阪神");
			WriteKey("CurrentUser", @"software/dortanix/野球簿/Ball", "Chara", "string", "○", "FSize", "int", "12");
			WriteKey("CurrentUser", @"software/dortanix/野球簿/Print/Data", "Odd", "int", "5");
			WriteKey("CurrentUser", @"software/dortanix/野球簿/Print/Game", "Sub", "int", "6");
			WriteKey("CurrentUser", @"software/dortanix/野球簿/Years", "AutoY", "int", "1");

			Assert.True(RunLauncher());

			Assert.Contains("K-123", ReadKey("software/dortanix/野球簿"));
			Assert.Contains("/opt/net", ReadKey("software/dortanix/野球簿net接続ツール"));
			// The order is checked line by line. Seeded values land at fixed lines: ABC at 0, ComB
			// at 3, Hteam at 11, Set at 15, Vteam at 18, Chara at 20, FSize at 23, Odd at 28 and
			// Sub at 32. The other lines are filled by the launcher.
			string[] expected = { "7", "0", "1", "4.0", "1.0", "9", "0", "1", "1", "1", "1", "巨人", "9", "8192", "8192", "S1", "0", "10", "阪神",
				"0", "○", "-16777216", "", "12", "0",
				"-16777216", "-16777216", "-16777216", "5",
				"-8355712", "-16777077", "-16777216", "6",
				"1", "1" };
			Assert.Equal(expected, File.ReadAllLines(Regi));
			Assert.True(InstallerStarted());
		}

		[Fact]
		public void MissingSubkeysKeepDefaultsAndLaterSavedSettingsAreCarried()
		{
			CopyToApp(Readme);
			CopyToApp(Installer);
			Directory.CreateDirectory(InstallFolder);
			WriteKey("CurrentUser", @"software/dortanix/野球簿", "ABC", "int", "3");
			WriteKey("CurrentUser", @"software/dortanix/野球簿/Print/Game", "Sub", "int", "6");
			WriteKey("CurrentUser", @"software/dortanix/野球簿/Years", "AutoY", "int", "1");

			Assert.True(RunLauncher());

			string[] lines = File.ReadAllLines(Regi);
			Assert.Equal(35, lines.Length);
			Assert.Equal("3", lines[0]);
			Assert.Equal("", lines[15]);
			Assert.Equal(new[] { "-16777216", "-16777116", "-8355712", "-16777077", "-16777216", "6", "1", "1" }, lines.Skip(27));
		}

		[Fact]
		public void SettingsOfAnotherTypeRemoveRegiAndStillStartTheInstaller()
		{
			CopyToApp(Readme);
			CopyToApp(Installer);
			Directory.CreateDirectory(InstallFolder);
			// ABC is stored as a string where the other tests use int.
			WriteKey("CurrentUser", @"software/dortanix/野球簿", "ABC", "string", "7");

			Assert.True(RunLauncher());

			Assert.False(File.Exists(Regi));
			Assert.True(InstallerStarted());
		}

		[Fact]
		public void MissingReadmeShowsTheErrorAndDoesNothingElse()
		{
			CopyToApp(Installer);
			Directory.CreateDirectory(InstallFolder);
			WriteKey("CurrentUser", @"software/dortanix/野球簿", "ABC", "int", "7");

			// A shorter five-second wait is used here, since a launcher still running at the
			// timeout is taken as showing its error.
			Assert.False(RunLauncher(5000));

			Assert.False(File.Exists(Regi));
			// Neither the settings nor the installer may be touched when the readme is missing.
			Assert.False(File.Exists(InstallerLog));
		}

		[Fact]
		public void MissingInstallerRemovesRegiAndShowsTheError()
		{
			CopyToApp(Readme);
			Directory.CreateDirectory(InstallFolder);
			WriteKey("CurrentUser", @"software/dortanix/野球簿", "ABC", "int", "7");

			Assert.False(RunLauncher(5000));

			Assert.False(File.Exists(Regi));
		}
	}
}
