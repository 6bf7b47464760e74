using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// The control's own dispatch interface, which Axftpneo (003_AxCALNEZO) forwards to. The property
/// DispIds are the ones the wrapper carries; Dir, Ls, GetFile and PutFile are one method each with an
/// optional last parameter, since the wrapper's shorter overloads look them up by name. The
/// control itself is not in the repository and nothing here can create it (see README).
/// </summary>
[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
public interface _ftpneo
{
	[DispId(1073938480)]
	bool TraceOn { get; set; }
	[DispId(1745027085)]
	string port { get; set; }
	[DispId(1745027084)]
	bool Passive { get; set; }
	[DispId(1745027083)]
	string Account { get; set; }
	[DispId(1745027082)]
	string Rest { get; set; }
	[DispId(1745027081)]
	string License { get; set; }
	[DispId(1745027080)]
	string PreCommand { get; set; }
	[DispId(1745027079)]
	string Copyright { get; set; }
	[DispId(1745027078)]
	string Filetype { get; set; }
	[DispId(1745027077)]
	string FileCode { get; set; }
	[DispId(1745027076)]
	string SysCode { get; set; }
	[DispId(1745027075)]
	string FtpCommand { get; }
	[DispId(1745027074)]
	int NoopTime { get; set; }
	[DispId(1745027073)]
	int ConnectTimeout { get; set; }
	[DispId(1745027072)]
	int TransTimeout { get; set; }
	void ShowAboutBox();
	void Connect(string remoteHost, string username, string password);
	void Abend();
	void DisConnect();
	void Login(string username, string password);
	void Cd(string directory);
	void Cwd(string directory);
	void Pwd();
	void FileSize(string file);
	void Dir([Optional] string file);
	void Ls([Optional] string file);
	void GetFile(string file, [Optional] string localFile);
	void PutFile(string file, [Optional] string localFile);
	void AppendFile(string file);
	void Noop();
	void Delete(string file);
	void MkDir(string directory);
	void RmDir(string directory);
	void Rename(string fileFrom, string fileTo);
	void Abort();
	void SiteCommand(string localCommand);
	void QuoteCommand(string extraCommand);
	bool IsIdle();
}
