/*
 * Prepares a settings hand-off for a first-time installer and then starts it. When the current
 * user's application data subfolder exists, Main copies two machine-wide registry values into the
 * current user's hive. It then reads the user's settings from the current-user key and four of its
 * subkeys, and writes them one value per line to regi.txt in that folder. If reading or writing
 * fails, regi.txt is removed and the installer is still started. If the folder is missing, the
 * installer is started directly.
 */
using System;
using System.Drawing;
using System.Diagnostics;
using System.Windows.Forms;
using Microsoft.Win32;
using IO = System.IO;

namespace NStart
{
	/// <summary>
	/// Form1 の概要の説明です。
	/// </summary>
	public class Form1 : System.Windows.Forms.Form
	{
		/// <summary>
		/// 必要なデザイナ変数です。
		/// </summary>
		private System.ComponentModel.Container components = null;
        public Form1()
		{
			//
			// Windows フォーム デザイナ サポートに必要です。
			//
			InitializeComponent();
		}
		/// <summary>
		/// 使用中のリソースをすべてクリーンアップします。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Components are released only when called through Dispose(), not from the finalizer.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#region Windows フォーム デザイナで生成されたコード
		/// <summary>
		/// デザイナ サポートに必要なメソッドです。このメソッドの内容を
		/// コード エディタで変更しないでください。
		/// </summary>
		private void InitializeComponent()
		{
			this.AutoScaleBaseSize = new System.Drawing.Size(7, 15);
            this.BackColor = SystemColors.Control;
            this.ClientSize = new System.Drawing.Size(292, 128);
			this.ControlBox = false;
			this.Name = "Form1";
			this.Text = "Form1";
			this.Load += new System.EventHandler(this.Form1_Load);

		}
		#endregion
		/// <summary>
		/// アプリケーションのメイン エントリ ポイントです。
		/// </summary>
		[STAThread]
		static void Main() 
		{
			string File1;

			int ABC
				,ADate
				,Click;
			string ComB
				,ComP;
			int ComZ
				,DH
				,H1
				,H2
				,H3
				,H4;
			string HTeam
				,Inn;
			int PType1
				,PType2;
			string Set;
			int TB
				,Tie;
			string VTeam;
			int AWin6;
			string AWin7;
			int AWin8;
			string AWin9;
			int AWin10
				,AWin11
				,AWin14
				,AWin15
				,AWin16
				,AWin17
				,AWin18
				,AWin19
				,AWin20
				,ALose3
				,ALose4
				,ALose5;

			IO.StreamWriter sw1=null;

			RegistryKey Key1;

			// This is the roaming application data folder of the current user, and every path
			// below is built under it.
			string Folder1=Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);

			if (IO.Directory.Exists(Folder1+@"\Cylavio\野球簿")==true)
			{
				try
				{
					// The source is a relative path, looked up in the current working directory.
					// If it is missing, the copy throws and the run stops here with the error.
					// When the later steps succeed, the copied text is overwritten, because the
					// StreamWriter opens regi.txt with append set to false.
					IO.File.Copy("初めにお読み下さい.txt",Folder1+@"\Cylavio\野球簿\regi.txt",true);
				}
				catch
				{
					MessageBox.Show("インストールに必要なファイルが存在しません","野球簿",MessageBoxButtons.OK,MessageBoxIcon.Error);
					return;
				}

				try
				{
					// The machine-wide value is copied to the current user only when it is a
					// non-empty string. A missing key makes OpenSubKey return null, so GetValue
					// throws and the empty catch skips the copy.
					Key1=Microsoft.Win32.Registry.LocalMachine;
					Key1=Key1.OpenSubKey(@"software\dortanix\野球簿");

					File1=(string)Key1.GetValue("key","");

					Key1.Close();

					if (File1!="" && File1!=null)
					{
						Key1=Microsoft.Win32.Registry.CurrentUser;
						Key1=Key1.CreateSubKey(@"software\dortanix\野球簿");

						Key1.SetValue("key",File1);

						Key1.Close();
					}
				}
				catch
				{
				}
				try
				{
					// This is the same copy as above, for the Path value of a second key.
					Key1=Microsoft.Win32.Registry.LocalMachine;
					Key1=Key1.OpenSubKey(@"software\dortanix\野球簿net接続ツール");

					File1=(string)Key1.GetValue("Path","");

					Key1.Close();

					if (File1!="" && File1!=null)
					{
						Key1=Microsoft.Win32.Registry.CurrentUser;
						Key1=Key1.CreateSubKey(@"software\dortanix\野球簿net接続ツール");

						Key1.SetValue("Path",File1);

						Key1.Close();
					}
				}
				catch
				{
				}

				try
				{
					// If this key is missing, Key1 is null and the first GetValue throws into the
					// outer catch, where regi.txt is deleted and the installer still starts. The
					// int casts also throw there when a value is stored with a non-DWORD type.
					Key1=Microsoft.Win32.Registry.CurrentUser;
					Key1=Key1.OpenSubKey(@"software\dortanix\野球簿");

					ABC=(int)Key1.GetValue("ABC",0);

					ADate=(int)Key1.GetValue("ADate",0);

					Click=(int)Key1.GetValue("Click",1);

					ComB=(string)Key1.GetValue("ComB","3.1");

					ComP=(string)Key1.GetValue("ComP","1.0");

					ComZ=(int)Key1.GetValue("ComZ",9);

					DH=(int)Key1.GetValue("DH",0);

					H1=(int)Key1.GetValue("H1",1);

					H2=(int)Key1.GetValue("H2",1);

					H3=(int)Key1.GetValue("H3",1);

					H4=(int)Key1.GetValue("H4",1);

					HTeam=(string)Key1.GetValue("Hteam","チーム2");

					Inn=(string)Key1.GetValue("Inn","9");

					PType1=(int)Key1.GetValue("PType1",8192);

					PType2=(int)Key1.GetValue("PType2",8192);

					// Set has no default, so a missing value stays null and is written later as an
					// empty line.
					Set=(string)Key1.GetValue("Set");

					TB=(int)Key1.GetValue("TB",0);

					Tie=(int)Key1.GetValue("Tie",10);

					VTeam=(string)Key1.GetValue("Vteam","チーム1");

					Key1.Close();

					// Defaults are set before the inner try. A subkey that is missing (OpenSubKey
					// returns null) is skipped and its values keep these defaults.
					AWin6=0;
					AWin7="";

					// Colors are kept as ARGB ints. Color.Black.ToArgb() is 0xFF000000, written as
					// -16777216, and Color.FromArgb(0,0,100) gives 0xFF000064, written as
					// -16777116.
					AWin8=Color.Black.ToArgb();
					AWin9="";
					AWin10=9;
					AWin11=0;

					AWin14=Color.Black.ToArgb();
					AWin15=Color.Black.ToArgb();
					AWin16=Color.Black.ToArgb();
					AWin17=Color.FromArgb(0,0,100).ToArgb();
					AWin18=Color.Gray.ToArgb();
					AWin19=Color.DarkBlue.ToArgb();
					AWin20=Color.Black.ToArgb();
					ALose3=Color.Gray.ToArgb();

					ALose4=1;
					ALose5=0;

					// An exception in any subkey stops at this inner catch. Values read before it
					// are kept, the rest keep the defaults above, and the file is still written.
					try
					{
						Key1=Microsoft.Win32.Registry.CurrentUser;
						Key1=Key1.OpenSubKey(@"software\dortanix\野球簿\Ball");
						if (Key1!=null)
						{
							AWin6=(int)Key1.GetValue("Bold",0);
							AWin7=(string)Key1.GetValue("Chara","");
							AWin8=(int)Key1.GetValue("Color",Color.Black.ToArgb());
							AWin9=(string)Key1.GetValue("Font","");
							AWin10=(int)Key1.GetValue("FSize",9);
							AWin11=(int)Key1.GetValue("Ita",0);

							Key1.Close();
						}

						Key1=Microsoft.Win32.Registry.CurrentUser;
						Key1=Key1.OpenSubKey(@"software\dortanix\野球簿\Print\Data");
						if (Key1!=null)
						{
							AWin14=(int)Key1.GetValue("Even",Color.Black.ToArgb());
							AWin15=(int)Key1.GetValue("Item",Color.Black.ToArgb());
							AWin16=(int)Key1.GetValue("Line",Color.Black.ToArgb());
							AWin17=(int)Key1.GetValue("Odd",Color.FromArgb(0,0,100).ToArgb());

							Key1.Close();
						}

						Key1=Microsoft.Win32.Registry.CurrentUser;
						Key1=Key1.OpenSubKey(@"software\dortanix\野球簿\Print\Game");
						if (Key1!=null)
						{
							AWin18=(int)Key1.GetValue("Det",Color.Gray.ToArgb());
							AWin19=(int)Key1.GetValue("Line",Color.DarkBlue.ToArgb());
							AWin20=(int)Key1.GetValue("Pla",Color.Black.ToArgb());
							ALose3=(int)Key1.GetValue("Sub",Color.Gray.ToArgb());

							Key1.Close();
						}

						Key1=Microsoft.Win32.Registry.CurrentUser;
						Key1=Key1.OpenSubKey(@"software\dortanix\野球簿\Years");
						if (Key1!=null)
						{
							ALose4=(int)Key1.GetValue("AutoC",1);

							ALose5=(int)Key1.GetValue("AutoY",0);

							Key1.Close();
						}
					}
					catch
					{
					}

					// The file holds 35 lines in a fixed order with no names, so a line's position
					// is the only thing that tells which setting it holds. Reordering or inserting
					// a write shifts every later line.
					sw1=new IO.StreamWriter(Folder1+@"\Cylavio\野球簿\regi.txt",false);
					sw1.WriteLine(ABC);
					sw1.WriteLine(ADate);
					sw1.WriteLine(Click);
					sw1.WriteLine(ComB);
					sw1.WriteLine(ComP);
					sw1.WriteLine(ComZ);
					sw1.WriteLine(DH);
					sw1.WriteLine(H1);
					sw1.WriteLine(H2);
					sw1.WriteLine(H3);
					sw1.WriteLine(H4);
					sw1.WriteLine(HTeam);
					sw1.WriteLine(Inn);
					sw1.WriteLine(PType1);
					sw1.WriteLine(PType2);
					sw1.WriteLine(Set);
					sw1.WriteLine(TB);
					sw1.WriteLine(Tie);
					sw1.WriteLine(VTeam);
					sw1.WriteLine(AWin6);
					sw1.WriteLine(AWin7);
					sw1.WriteLine(AWin8);
					sw1.WriteLine(AWin9);
					sw1.WriteLine(AWin10);
					sw1.WriteLine(AWin11);
					sw1.WriteLine(AWin14);
					sw1.WriteLine(AWin15);
					sw1.WriteLine(AWin16);
					sw1.WriteLine(AWin17);
					sw1.WriteLine(AWin18);
					sw1.WriteLine(AWin19);
					sw1.WriteLine(AWin20);
					sw1.WriteLine(ALose3);
					sw1.WriteLine(ALose4);
					sw1.WriteLine(ALose5);
					sw1.Close();

					// The installer is started only after sw1 is closed, so regi.txt has been
					// flushed. If the installer cannot start, regi.txt is deleted before the error
					// is shown.
					try
					{
						Process proc1=new Process();
						proc1.StartInfo.FileName=@"インストール(初回インストール用).exe";
						proc1.Start();
					}
					catch
					{
						IO.File.Delete(Folder1+@"\Cylavio\野球簿\regi.txt");
						MessageBox.Show("インストールに必要なファイルが存在しません","野球簿",MessageBoxButtons.OK,MessageBoxIcon.Error);
					}
				}
				catch
				{
					if (sw1!=null)
					{
						// Closed so that the file can be deleted; a close that fails again is ignored.
						try
						{
							sw1.Close();
						}
						catch
						{
						}
						sw1=null;
					}
					// File.Delete does not throw for an absent file, so this also covers a failure
					// before the writer was created, which leaves the copied text in place.
					IO.File.Delete(Folder1+@"\Cylavio\野球簿\regi.txt");

					// Unlike the success path, the installer starts here with no regi.txt present.
					try
					{
						Process proc1=new Process();
						proc1.StartInfo.FileName=@"インストール(初回インストール用).exe";
						proc1.Start();
					}
					catch
					{
						MessageBox.Show("インストールに必要なファイルが存在しません","野球簿",MessageBoxButtons.OK,MessageBoxIcon.Error);
					}
				}
			}
			else
			{
				// Without the application data subfolder, no settings are carried over and only
				// the installer is started.
				try
				{
					Process proc1=new Process();
					proc1.StartInfo.FileName=@"インストール(初回インストール用).exe";
					proc1.Start();
				}
				catch
				{
					MessageBox.Show("インストールに必要なファイルが存在しません","野球簿",MessageBoxButtons.OK,MessageBoxIcon.Error);
				}
			}
		}

		/// <summary>
		/// This handler is attached to Load in InitializeComponent and does nothing.
		/// </summary>
		private void Form1_Load(object sender, System.EventArgs e)
		{
		}
	}
}
