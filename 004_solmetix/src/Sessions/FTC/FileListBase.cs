using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;



namespace solmetix.Sessions.FTC
{
	public abstract class FileListBase : Log.ILogSource
	{
		public struct CreateFolderInfo
		{
			public string Label;
			public string DestFolder;
			public string SrcFolder;
		}
		#region Member Var...
		protected IconTable					_iconTable;

		protected List<FileListFileInfo>	_lstDrive;		// Drive list
		protected List<FileListFileInfo>	_lstRawData;	// Raw type list
		protected List<FileListFileInfo>	_lstDir;		// Directory list
		protected List<FileListFileInfo>	_lstFile;		// File list

		protected readonly object			_lockObj		= new object();
		protected IntPtr					_hWnd			= IntPtr.Zero;
		protected string					_currentRoot	= String.Empty;
		protected string					_currentFolder	= String.Empty;
		protected System.Threading.AutoResetEvent
											_eventUIUpdateList = new System.Threading.AutoResetEvent(false);

		protected FlStatus					_flStatus;

		protected TransFileList				_transFileList;
		protected CreateFolderInfo			_trsCreateFolderInfo;
		#endregion


		public FileListBase(IntPtr hWnd)
		{
			_hWnd = hWnd;

			_lstDrive	= new List<FileListFileInfo>();
			_lstRawData	= new List<FileListFileInfo>();
			_lstDir		= new List<FileListFileInfo>();
			_lstFile	= new List<FileListFileInfo>();
		}

		public virtual string ModuleName { get { return GetType().Name; } }

		public Action<FileManagerParamBase> OnFMCallback {
			get; set;
		}

		/// <summary>
		/// File Path SlashChar
		/// </summary>
		public virtual char SlashChar { get { return '\\'; } }

		/// <summary>
		/// Current root string
		/// </summary>
		public string CurrentRoot { get { return _currentRoot; } }

		/// <summary>
		/// Current folder string
		/// </summary>
		public string CurrentFolder { get { return _currentFolder; } }

		/// <summary>
		/// Current path that including root & folder string
		/// </summary>
		public string CurrentPath {
			get {
				// With no root, the path is empty even when a folder is set.
				if (String.IsNullOrEmpty(_currentRoot)) {
					return "";
				}
				else if (String.IsNullOrEmpty(_currentFolder)) {
					// Some OS Platform would return path with separator
					if (_currentRoot.EndsWith("/")) {
						return _currentRoot;
					}
					return _currentRoot + SlashChar;
				}
				else {
					string path = _currentRoot;
					// A root that is only the separator, such as "/", gets no extra separator
					// before the folder.
					if (_currentRoot != string.Format("{0}", SlashChar)) {
						path += SlashChar;
					}
					return path + _currentFolder;
				}

			}
		}

		#region Init & UnInit
		public virtual void Init(IconTable iconTable)
		{
			_iconTable = iconTable;
		}

		public abstract void UnInit();
        #endregion

        /// <summary>
        /// 读取目录
        /// </summary>
        /// <param name="folder">文件夹路径</param>
        /// <returns>返回状态</returns>
        public abstract FlStatus LoadList(string folder);

		/// <summary>
		/// 读取磁盘
		/// </summary>
		/// <returns>返回状态</returns>
		public abstract uint ReloadDrive();

		/// <summary>
		/// Init for current root & folder
		/// </summary>
		/// <param name="root"></param>
		/// <param name="folder"></param>
		public virtual void InitParentFolder(string root, string folder)
		{
			_currentRoot = root;
			_currentFolder = folder;
		}

		/* Abstract functions must be define in Derived classes
		 */
		#region Abstract Functions
		protected abstract List<FileListFileInfo> DefaultTypeRule(ref FInfoType type);

		protected abstract bool CreateTransferList(List<KeyValuePair<UInt32, FileListFileInfo>> lstTrs,
			string destFolder, char destSlash);

		public abstract bool ParseFilePath(string fullPath,
            ref string root, ref string folder, ref string label);

        /// <summary>
        /// 建立目录
        /// </summary>
        /// <param name="type">展示文件类型</param>
        /// <param name="newName">文件名</param>
        /// <param name="path">文件路径</param>
        /// <param name="pushInfo">推送信息</param>
        /// <param name="attributes">属性信息</param>
        /// <returns></returns>
        public abstract bool CreateFolder(byte type, string newName, string path = null,
			Iris.PushInfo pushInfo = null, FileAttributes attributes = 0);

		public abstract UInt16 RemoveFile(byte type, List<uint> lstIdx);

		public abstract bool RenameFile(byte type, uint idx, string newName);

		/// <summary>
		/// Correct path with slash, even if path is unformat
		/// </summary>
		/// <param name="path"></param>
		/// <returns></returns>
		public abstract string CorrectPath(string path);
		#endregion
		#region List Functions
		public virtual void GetCurrentParentFolder(ref string root, ref string folder)
		{
			root	= _currentRoot;
			folder	= _currentFolder;
		}

		protected virtual void Reset(FInfoType type = FInfoType.Undefined)
		{
			// Undefined clears both the drive list and the folder/file lists. The second call
			// passes File|Dir, and the File bit is the one that clears all three content lists.
			if (type == FInfoType.Undefined) {
				Reset(FInfoType.Drive);
				Reset(FInfoType.File | FInfoType.Dir);
				return;
			}

			lock (_lockObj) {
				if (((type & FInfoType.Drive) == FInfoType.Drive)) {
					_currentRoot = "";
					_lstDrive.Clear();
				}

				// Only the File bit is tested, so a Reset with just Dir clears nothing.
				if (((type & FInfoType.File) == FInfoType.File)) {
					_currentFolder = "";
					_lstFile.Clear();
					_lstDir.Clear();
					_lstRawData.Clear();
				}
			}
		}

		/// <summary>
		/// Get List Size depend on type
		/// </summary>
		/// <param name="type"></param>
		/// <param name="flStatus"></param>
		/// <param name="listReturnType"></param>
		/// <returns></returns>
		public virtual uint GetSize(FInfoType type, ref FlStatus? flStatus,	ref FInfoType? listReturnType)
		{
			uint size = 0;
			lock (_lockObj) {
				size = (uint)DefaultTypeRule(ref type).Count;
				if (flStatus != null) {
					flStatus = _flStatus;
				}

				if (listReturnType != null) {
					listReturnType = type;
				}
			}
			return size;
		}

		/// <summary>
		/// Add drive info into list
		/// </summary>
		/// <param name="path"></param>
		/// <param name="dispName"></param>
		/// <param name="driveType"></param>
		/// <param name="iconIdx"></param>
		/// <returns></returns>
		protected virtual bool AddNewDrv(String path, String dispName = null,
				byte? driveType = null, uint? iconIdx = null)
		{
			FileListDriveInfo curDriveInfo	= new FileListDriveInfo();
			curDriveInfo.DrivePath			= path;
			curDriveInfo.Label				= dispName ?? GetDisplayName(path);

			uint attribute					= GetAttributes(path);
			curDriveInfo.DriveType = driveType ?? (byte)Utilities.Kernel32.GetDriveType(path);
			// A given driveType is trusted as it is, and the shell type name is then skipped and
			// left empty.
			curDriveInfo.TypeName			= driveType.HasValue ? "" : GetTypeName(path, null);
			// 0x10 is the directory attribute bit, so drives are treated as folders in IsFolder.
			curDriveInfo.Attribute			= 0x10;
			if (iconIdx != null)
				curDriveInfo.IconIdx		= (int)iconIdx;
			// The icon comes from the shell only when no valid index was passed in, which assumes
			// a new entry starts with a negative IconIdx.
			if (curDriveInfo.IconIdx < 0) {
				curDriveInfo.IconIdx		= _iconTable.AddIcon(path, (FileAttributes)attribute);
			}

			this.AddInfo(curDriveInfo, (byte)FInfoType.Drive);
			return true;
		}

		/// <summary>
		/// Add a new parent folder info, args type always be zero
		/// </summary>
		/// <param name="type"></param>
		/// <returns></returns>
		public virtual bool AddParentFolder(byte type = 0)
		{
			FileListFileInfo parentInfo		= new FileListFileInfo(true);
			parentInfo.Label				= String.Format(".."); // Give it a special name
			parentInfo.Attribute			= 0x10;
			parentInfo.IconIdx				= _iconTable.AddIcon(parentInfo.Label);

			// AddInfo returns the raw index, so any index from 0 up counts as success here.
			return this.AddInfo(parentInfo, (byte)FInfoType.Dir) >= 0;
		}

		/// <summary>
		/// Get display name from file by file path
		/// </summary>
		/// <param name="file"></param>
		/// <returns></returns>
		protected virtual string GetDisplayName(String file)
		{
			solmetix.Utilities.Shell32.SHFILEINFO shFileInfo		= new solmetix.Utilities.Shell32.SHFILEINFO();
			if (Utilities.Shell32.SHGetFileInfo(file, 0xFFFFFFFF, ref shFileInfo,
					(uint)Marshal.SizeOf(shFileInfo),
					Utilities.Shell32.SHGFI.SHGFI_ATTRIBUTES| Utilities.Shell32.SHGFI.SHGFI_DISPLAYNAME) != IntPtr.Zero) {
				return shFileInfo.szDisplayName;
			}
			
			return "";
		}

		/// <summary>
		/// Get attribute from file by file path
		/// </summary>
		/// <param name="file"></param>
		/// <returns></returns>
		protected virtual uint GetAttributes(String file)
		{
			solmetix.Utilities.Shell32.SHFILEINFO shFileInfo = new solmetix.Utilities.Shell32.SHFILEINFO();
			if (Utilities.Shell32.SHGetFileInfo(file, 0xFFFFFFFF, ref shFileInfo,
					(uint)Marshal.SizeOf(shFileInfo),
					Utilities.Shell32.SHGFI.SHGFI_ATTRIBUTES| Utilities.Shell32.SHGFI.SHGFI_DISPLAYNAME) != IntPtr.Zero) {
				return shFileInfo.dwAttributes;
			}

			return 0;
		}

		/// <summary>
		/// Get typename from file by file path
		/// </summary>
		/// <param name="file"></param>
		/// <param name="attribute"></param>
		/// <returns></returns>
		protected virtual string GetTypeName(String file, uint? attribute)
		{
			solmetix.Utilities.Shell32.SHFILEINFO shFileInfo = new solmetix.Utilities.Shell32.SHFILEINFO();
			uint flags = (uint)Utilities.Shell32.SHGFI.SHGFI_TYPENAME;
			if (attribute != null) {
				flags |= (uint)Utilities.Shell32.SHGFI.SHGFI_USEFILEATTRIBUTES;
			}

			// The type name starts as blanks, and the trim removes them again, so a failed lookup
			// cannot leave a null string.
			shFileInfo.szTypeName = "    ";
			if (Utilities.Shell32.SHGetFileInfo(file, attribute ?? 0xFFFFFFFF, ref shFileInfo,
					(uint)Marshal.SizeOf(shFileInfo), flags) != IntPtr.Zero) {
				return shFileInfo.szTypeName.Trim(new char[] { ' ' });
			}

			return "";
		}

		/// <summary>
		/// Get system folder path
		/// </summary>
		/// <param name="csidl"></param>
		/// <returns></returns>
		protected virtual string GetSystemFolder(uint csidl)
		{
			// The csidl value is used only when it matches an Environment.SpecialFolder member.
			// Otherwise the result is empty.
			if (Enum.IsDefined(typeof(Environment.SpecialFolder), (int)csidl)) {
				return Environment.GetFolderPath((Environment.SpecialFolder)csidl);
			}
			return "";
		}

		/// <summary>
		/// Get filelistfileinfo depend on type and idx
		/// </summary>
		/// <param name="idx"></param>
		/// <param name="fileInfo"></param>
		/// <param name="type"></param>
		/// <returns></returns>
		public virtual bool GetFileInfo(uint idx, ref FileListFileInfo fileInfo, byte type = 0)
		{
			bool ret = false;
			lock (_lockObj) {
				var listType	= (FInfoType)type;
				var list		= DefaultTypeRule(ref listType);
				if (list.Count > 0 && (idx < list.Count)) {
					fileInfo	= list[(int)idx];
					ret			= true;
				}
			}
			return ret;
		}

		/// <summary>
		/// Get first share folder info
		/// </summary>
		/// <param name="linkId"></param>
		/// <param name="returnFileInfo"></param>
		/// <param name="type"></param>
		/// <returns></returns>
		public virtual bool GetFileInfo(String linkId, ref FileListFileInfo returnFileInfo, byte type = 0)
		{
			lock (_lockObj) {
				FInfoType listType	= (FInfoType)type;
				var list			= DefaultTypeRule(ref listType);
				var key				= list.Find(info => {
					FileListDriveInfo driveInfo = info as FileListDriveInfo;
					if (driveInfo != null) {
						return string.Compare(driveInfo.DrivePath, linkId, true) == 0;
					}
					return false;
				});
				// Only a match whose Seq is not 0 counts as found. The found entry is
				// written to returnFileInfo.
				if (key == null || key.Seq == 0) {
					return false;
				}
				returnFileInfo = key;
			}
			return true;
		}

		/// <summary>
		/// Check the file is a folder or not
		/// </summary>
		/// <param name="type"></param>
		/// <param name="idx"></param>
		/// <returns></returns>
		public virtual bool IsFolder(byte type, uint idx)
		{
			lock (_lockObj) {
				if (Enum.IsDefined(typeof(FInfoType), (int)type)) {
					FInfoType listType = (FInfoType)type;
					var list = DefaultTypeRule(ref listType);
					if (list.Count > 0 && (idx < list.Count)) {
						return (list[(int)idx].Attribute & 0x10) != 0;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// Get the file path depend on type & idx, you can get it by root/folder/label 
		/// </summary>
		/// <param name="type"></param>
		/// <param name="idx"></param>
		/// <param name="root"></param>
		/// <param name="folder"></param>
		/// <param name="label"></param>
		/// <param name="onlyFolder"></param>
		/// <returns></returns>
		public virtual string GetFilePath(byte type, uint idx,
			ref string root, ref string folder, ref string label, bool? onlyFolder = false)
		{
			String filePath = "";
			lock (_lockObj) {
				if (Enum.IsDefined(typeof(FInfoType), (int)type)) {
					FInfoType listType = (FInfoType)type;
					var list = DefaultTypeRule(ref listType);
					if (list.Count > 0 && (idx < list.Count)) {
						// With onlyFolder set, folder entries yield an empty path while files
						// still resolve.
						if (onlyFolder != null && (bool)onlyFolder && (list[(int)idx].Attribute & 0x10) != 0) {
							filePath = "";
						}
						else if (type == (byte)FInfoType.Drive) {
							filePath = ((FileListDriveInfo)list[(int)idx]).DrivePath;
							// if root != null, it also means that initialize is needed
							if (root != null) {
								root = filePath;
							}
						}
						else {
							if (root != null) {
								root = _currentRoot;
							}

							if (folder != null) {
								folder = _currentFolder;
							}

							if (label != null) {
								label = list[(int)idx].Label;
							}

							// ".." resolves to the parent of the current folder. At the root of a
							// drive it resolves to an empty path.
							if (list[(int)idx].Label == "..") {
								if (String.IsNullOrEmpty(_currentFolder)) {
									filePath = "";
                                }
								else {
									filePath = String.Format("{0}\\{1}", _currentRoot, _currentFolder);
									TrimPath(ref filePath, 1);
								}
							}
							else {
								String subFolder = _currentFolder + "\\";
								filePath = String.Format("{0}\\{1}{2}", _currentRoot, String.IsNullOrEmpty(_currentFolder) ? "" : subFolder, list[(int)idx].Label);
							}
						}
					}
				}
			}
			return filePath;
		}

		#region Pack some attributes Functions
		public static string PackFileTimeStr(System.Runtime.InteropServices.ComTypes.FILETIME time)
		{
			// A FILETIME where either half is zero is shown as an empty text.
			if (time.dwLowDateTime != 0 && (time.dwHighDateTime > 0)) {
				return solmetix.Utilities.Time.PackDateTimeString(solmetix.Utilities.Time.FromFILETIME(time));
			}
			return "";
		}

		public static string PackFileSizeStr(UInt64 size, bool isFolder = false)
		{
			string fileSize = "";
			if (size > 0) {
				string byteLen = "bKMGTPE";
				int pos = 0;
				ulong count = size;
				double lastRemainder = size * 1.0;
				// Divide by 1024 until less than 1024 remains. lastRemainder keeps the fraction of
				// the last step for the one-decimal display.
				while (count / 0x400 > 0) {
					lastRemainder	= ((count * 1.0) / 0x400);
					count			= count / 0x400;
					pos++;
				}
				// Example: 1536 bytes loops once, leaving 1.5 and pos 1, so the text is "1.5 KB".
				// With pos 0 the unit is "b" followed by a space. The table reaches E, which
				// covers every UInt64 size.
				fileSize			= String.Format("{0:f1} {1}{2}", lastRemainder, byteLen.Substring(pos, 1), pos == 0 ? ' ' : 'B');
			}
			else {
				// A zero-size folder shows an empty text, while a zero-size file shows "0 KB".
				if (!isFolder)
					fileSize		= "0 KB";
			}
			return fileSize;
		}

		public static string PackFileRemainTimeStr(uint time)
		{
			string remainTime	= "";
			bool istOverOneDay	= false;

			string remainTimeSecStr		= solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_SECOND;
			string remainTimeMinStr		= solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_MINUTE;
			string remainTimeHourStr	= solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_HOUR;

			string timeSec = "";
			string timeMin = "";
			string timeHour = "";

			uint tmpStoreTime = 0;

			// tmpStoreTime holds whole minutes here. Under one minute, only the seconds text is
			// returned.
			tmpStoreTime = (time / 60);
			if (tmpStoreTime > 0) {
				timeSec = String.Format("{0} {1}", time % 60, remainTimeSecStr);
				// hourCount is whole hours. tmpStoreTime % 60 is put into the minute text, as the
				// whole minutes are in tmpStoreTime.
				uint hourCount = tmpStoreTime / 60;
				if (hourCount > 0) {
					timeMin = String.Format("{0} {1}", tmpStoreTime % 60, remainTimeMinStr);
					// At 24 hours or more, the hour/minute/second texts are dropped and only the
					// "calculate" resource text is returned.
					tmpStoreTime = hourCount / 24;
					if (tmpStoreTime > 0) {
						// one day
						remainTime = solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_CALCULATE;
						istOverOneDay = true;
					}
					else {
						timeHour = String.Format("{0} {1}", hourCount, remainTimeHourStr);
					}
				}
				else {
					// Under one hour the minute text uses tmpStoreTime, and timeHour stays empty,
					// so the result starts with a space.
					timeMin = String.Format("{0} {1}", tmpStoreTime, remainTimeMinStr);
				}

				if (!istOverOneDay) {
					remainTime = String.Format("{0} {1} {2}", timeHour, timeMin, timeSec);
				}
			}
			else {
				remainTime = String.Format("{0} {1}", time, remainTimeSecStr);
			}
			return remainTime;
		}
		#endregion

		/// <summary>
		/// Get file size depend on type & idx
		/// </summary>
		/// <param name="type"></param>
		/// <param name="idx"></param>
		/// <returns></returns>
		public virtual Int64 GetFileSize(byte type, uint idx)
		{
			Int64 fsize = 0;
			lock (_lockObj) {
				FInfoType listType = (FInfoType)type;
				var list = DefaultTypeRule(ref listType);
				if (list.Count > 0 && (idx < list.Count)) {
					fsize = list[(int)idx].FileSize;
				}
			}
			return fsize;
		}

		/// <summary>
		/// Send a file operation request, if success, it will return 0
		/// </summary>
		/// <param name="func"></param>
		/// <param name="from"></param>
		/// <param name="to"></param>
		/// <returns></returns>
		protected virtual UInt16 DoFileOperation(uint func, string from, string to)
		{
			UInt16 errorMsg = 0;
			if (String.IsNullOrEmpty(from)) {
				return unchecked((UInt16)Common.ERROR_RESULT.ERROR_FM_PATH);
			}

			Utilities.Shell32.SHFILEOPSTRUCT curDelFiles = new Utilities.Shell32.SHFILEOPSTRUCT();

			string packFrom = from, packTo = to;
			// SHFileOperation expects pFrom and pTo as lists that end in a double null. Adding one
			// null here leaves the marshaller to supply the final one.
			packFrom += "\0";
			packTo += "\0";

			if (_hWnd != IntPtr.Zero) {
				curDelFiles.hwnd = _hWnd;
			}

			curDelFiles.wFunc = func;
			if (func == (uint)Utilities.Shell32.FileFunc.FO_DELETE) {
				// 0x0040 on delete asks the shell to allow undo, which sends files to the Recycle
				// Bin instead of erasing them.
				curDelFiles.fFlags |= 0x0040;
			}
			curDelFiles.pFrom = packFrom;
			if (!String.IsNullOrEmpty(to)) {
				curDelFiles.pTo = packTo;
			}

			// Do Operation
			int rc = Utilities.Shell32.SHFileOperation(ref curDelFiles);
			if (rc != 0) {
				Log.CLogger.LOG_ERR(ModuleName, "File Operation {0}.. RC({1})", func, rc);
				// Only result 0x20 maps to ERROR_FM_USING. Every other nonzero shell result is
				// reported as ERROR_FM_UNKNOWN.
				if (rc == 0x20L) {
					// ERROR FM in using
					errorMsg = unchecked((UInt16)Common.ERROR_RESULT.ERROR_FM_USING);
				}
				else {
					errorMsg = unchecked((UInt16)Common.ERROR_RESULT.ERROR_FM_UNKNOWN);
				}
			}
			return errorMsg;
		}

		/// <summary>
		/// Send a file operation request, if success, it will return 0
		/// </summary>
		/// <param name="func"></param>
		/// <param name="froms"></param>
		/// <param name="tos"></param>
		/// <returns></returns>
		protected virtual UInt16 DoFileOperation(uint func, string[] froms, string[] tos)
		{
			UInt16 errorMsg = 0;
			// An empty tos array is allowed, for example on delete. Only a null tos is refused.
			if (froms == null || (froms.Length == 0) || tos == null) {
				return unchecked((UInt16)Common.ERROR_RESULT.ERROR_FM_PATH);
			}

			Utilities.Shell32.SHFILEOPSTRUCT curDelFiles = new Utilities.Shell32.SHFILEOPSTRUCT();

			string packFroms = PackFilePathStringForFO(froms);
			string packTos = PackFilePathStringForFO(tos);
			packFroms += '\0';
			packTos += '\0';
			if (_hWnd != IntPtr.Zero) {
				curDelFiles.hwnd = _hWnd;
			}

			curDelFiles.wFunc = func;
			if (func == (uint)Utilities.Shell32.FileFunc.FO_DELETE) {
				curDelFiles.fFlags |= 0x0040;
			}
			// 0x0001 tells the shell that pTo lists one destination for each source. It is set
			// only when more than one target is given.
			if (tos.Length > 1) {
				curDelFiles.fFlags |= 0x0001;
			}

			curDelFiles.pFrom = packFroms;
			// This test is always true because packTos always carries at least one null, so pTo is
			// set even when tos is empty.
			if (!String.IsNullOrEmpty(packTos)) {
				curDelFiles.pTo = packTos;
			}

			// Do Operation
			int rc = Utilities.Shell32.SHFileOperation(ref curDelFiles);
			if (rc != 0) {
				Log.CLogger.LOG_ERR(ModuleName, "File Operation {0}.. RC({1})", func, rc);
				if (rc == 0x20L) {
					// ERROR FM in using
					errorMsg = unchecked((UInt16)Common.ERROR_RESULT.ERROR_FM_USING);
				}
				else {
					errorMsg = unchecked((UInt16)Common.ERROR_RESULT.ERROR_FM_UNKNOWN);
				}
			}
			return errorMsg;
		}

		/// <summary>
		/// Pack file path array to string, some os only can support this way
		/// </summary>
		/// <param name="paths"></param>
		/// <returns></returns>
		protected virtual string PackFilePathStringForFO(string[] paths)
		{
			string packPaths = "";
			foreach (string path in paths) {
				// Each path ends in its own null. The caller adds the last null that closes the
				// list.
				packPaths += String.Format("{0}\0", path);
			}
			return packPaths;
		}

		/// <summary>
		/// Remove path's level, each level divided by '\'
		/// </summary>
		/// <param name="path"></param>
		/// <param name="level"></param>
		public virtual void TrimPath(ref string path, int level)
		{
			if (String.IsNullOrEmpty(path)) {
				return;
			}

			// When no '\' is left, further levels do nothing, so a level larger than the depth
			// stops at the first segment.
			for (int i = 0; i < level; i++) {
				int pos = path.LastIndexOf('\\');
				if (pos >= 0) {
					path = path.Substring(0, pos);
				}
			}

			// Trimming "C:\dir" leaves "C:". The slash is put back so the result still names the
			// drive root and not the current folder on that drive.
			if (path.EndsWith(":") && (String.Equals(System.IO.Path.GetPathRoot(path), path, StringComparison.OrdinalIgnoreCase))) {
				path = path + "\\";
			}
		}

		/// <summary>
		/// Check a file is exist or not
		/// </summary>
		/// <param name="file"></param>
		/// <returns></returns>
		public virtual bool IsFileExists(string file)
		{
			bool ret = false;
			lock (_lockObj) {
				FInfoType listType = FInfoType.Undefined;
				foreach (FileListFileInfo fInfo in DefaultTypeRule(ref listType)) {
					if (fInfo.Label == file) {
						ret = true;
						break;
					}
				}
			}
			return ret;
		}

		/// <summary>
		/// Get file's seq depend on type & idx
		/// </summary>
		/// <param name="idx"></param>
		/// <param name="type"></param>
		/// <returns></returns>
		public virtual uint GetFileSeq(uint idx, byte type = 0)
		{
			uint seq = 0;
			lock (_lockObj) {
				if (Enum.IsDefined(typeof(FInfoType), (int)type)) {
					FInfoType listType = (FInfoType)type;
					var list = DefaultTypeRule(ref listType);
					if (list.Count > 0 && (idx < list.Count)) {
						seq = list[(int)idx].Seq;
					}
				}
			}
			return seq;
		}

		/// <summary>
		/// Check support print depend on type & idx
		/// </summary>
		/// <param name="type"></param>
		/// <param name="idx"></param>
		/// <returns></returns>
		public virtual bool IsSupportPrint(byte type, uint idx)
		{
			bool result = false;
			lock (_lockObj) {
				if (Enum.IsDefined(typeof(FInfoType), (int)type)) {
					FInfoType listType = (FInfoType)type;
					var list = DefaultTypeRule(ref listType);
					if (list.Count > 0 && (idx < list.Count)) {
						// Only non-folders are checked. A name whose only dot is the first
						// character, such as ".profile", has no extension here.
						if ((list[(int)idx].Attribute & (byte)System.IO.FileAttributes.Directory) == 0) {
							string filePath = list[(int)idx].Label;
							int ext_pos = filePath.LastIndexOf('.');
							if (ext_pos > 0) {
								string fileExt = filePath.Substring(ext_pos);
								// bufSize goes in as the buffer capacity and comes back as the
								// length written. A zero length means no print verb is registered.
								UInt32 bufSize = 0x105; // MAX_PATH
								StringBuilder strAssoc = new StringBuilder((Int32)bufSize);

								result = (Utilities.Shlwapi.AssocQueryString(Utilities.Shlwapi.AssocF.None,
									Utilities.Shlwapi.AssocStr.Executable,
									fileExt, "print", strAssoc, ref bufSize) == 0) && (bufSize != 0);
								Log.CLogger.LOG_DEBUG(ModuleName,
									"[FM] File support print (%d) [%S] (%S)Assoc[%S]",
									result, filePath, fileExt, strAssoc.ToString());
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Create transfer list (Download & Upload) depend on source's list & dest folder(absolute path)
		/// </summary>
		/// <param name="list"></param>
		/// <param name="destFolder"></param>
		/// <param name="destSlash"></param>
		/// <returns></returns>
		public virtual bool CreateTransferList(List<uint> list, string destFolder, char destSlash)
		{
			List<KeyValuePair<UInt32, FileListFileInfo>> lstTrs = new List<KeyValuePair<UInt32, FileListFileInfo>>();

			// _lstRawData is read under _lockObj here, and GetFileSeq takes the same lock for
			// each item.
			lock (_lockObj) {
				int rawDataCount = _lstRawData.Count;
				int count		= list.Count;
				for (int i = 0; i < count; i++) {
					// Indices that fall outside _lstRawData are skipped without notice. The transfer
					// starts only if at least one of them was valid.
					if (list[i] < rawDataCount) {
						lstTrs.Add(
							new KeyValuePair<UInt32, FileListFileInfo>
							(GetFileSeq(list[i]), _lstRawData[(int)list[i]]));
					}
				}
			}

			if (lstTrs.Count <= 0) {
				Log.CLogger.LOG_ERR(ModuleName, "Failed to CreateTransferList..");
				return false;
			}

			return CreateTransferList(lstTrs, destFolder, destSlash);
		}

		/// <summary>
		/// Init sublist in transfer file list object
		/// </summary>
		/// <param name="recursive"></param>
		/// <returns></returns>
		public virtual bool LoadTransFileSubList(bool recursive = false)
		{
			if (_transFileList != null) {
				return _transFileList.LoadSubList(recursive);
			}
			Log.CLogger.LOG_DEBUG(ModuleName, "[LoadTransFileSubList] Wrong transfer list object!");
			return false;
		}

		/// <summary>
		/// Send a file transfer request depend on current list, each time it will invoke a new request
		/// </summary>
		/// <param name="srcBaseFolder"></param>
		/// <param name="srcSubFolder"></param>
		/// <param name="destBaseFolder"></param>
		/// <param name="destSubFolder"></param>
		/// <param name="fileInfo"></param>
		/// <param name="fileIdx"></param>
		/// <param name="trsStatus"></param>
		/// <returns></returns>
		public virtual bool GetTransFileRequest(ref string srcBaseFolder, ref string srcSubFolder,
			ref string destBaseFolder, ref string destSubFolder, ref FileListFileInfo fileInfo, ref uint fileIdx, ref FileTransferStatus trsStatus)
		{
			if (_transFileList != null) {
				return _transFileList.GetReqTransferFile(ref srcBaseFolder, ref srcSubFolder,
					ref destBaseFolder, ref destSubFolder, ref fileInfo, ref fileIdx, ref trsStatus);
			}
			Log.CLogger.LOG_DEBUG(ModuleName, "[GetTransFileRequest] Wrong transfer list object!");
			return false;
		}

		/// <summary>
		/// Get remain transfer list status(how many dir & how many files) depend on transferlist
		/// </summary>
		/// <param name="filesNeedTrans"></param>
		/// <param name="dirNeedTrans"></param>
		/// <returns></returns>
		public virtual bool GetTransListInfo(ref uint filesNeedTrans, ref uint dirNeedTrans)
		{
			if (_transFileList != null) {
				return _transFileList.GetTransListInfo(ref filesNeedTrans, ref dirNeedTrans);
			}
			Log.CLogger.LOG_DEBUG(ModuleName, "[GetTransFileRequest] Wrong transfer list object!");
			return false;
		}

		/// <summary>
		/// Release transfer list object
		/// </summary>
		public virtual void TerminateTransferList()
		{
			if (_transFileList != null) {
				_transFileList = null;
			}

			// The pending create-folder info is cleared even when no list was active.
			_trsCreateFolderInfo.Label = "";
			_trsCreateFolderInfo.DestFolder = "";
			_trsCreateFolderInfo.SrcFolder = "";
		}

		public virtual bool IsFileTransfering()
		{
			return _transFileList != null;
		}
        #endregion
        /// <summary>
        /// 接收到创建文件夹成功时，修改transfer list 中的目录数量
        /// </summary>
        /// <param name="param"></param>
        /// <returns></returns>
        public virtual bool ProcCreateNewFolder(ref FileManagerParamBase param)
		{
			if (_transFileList != null) {
				// Only a successful reply that is FileManagerParamNewFolder updates the queue. It
				// is stamped with the pending source folder and label first.
				if (param?.FuncResult == Common.ERROR_RESULT.ERROR_SUCCESS) {
					if (param is FileManagerParamNewFolder retParam) {
						retParam.ShareFolder = _trsCreateFolderInfo.SrcFolder;
						retParam.FilePath = _trsCreateFolderInfo.Label;
						return _transFileList.UpdateCreateNewFolder(param);
					}
				}
				else {
					Log.CLogger.LOG_DEBUG(ModuleName,
						"[FM] Failed to create a new folder : [{0}] {1}",
						_trsCreateFolderInfo.SrcFolder, 
						_trsCreateFolderInfo.Label);
				}
			}
			return false;
		}

		/// <summary>
		/// 使用sublist更新目录文件
		/// </summary>
		/// <param name="param"></param>
		/// <param name="isSrcFolder"></param>
		/// <returns></returns>
		public virtual bool ProcPathChg(FileManagerParamBase param, bool isSrcFolder = true)
		{
			// Without an active transfer list, these handlers return false and do nothing.
			return _transFileList != null && _transFileList.ProcPathChg(param, isSrcFolder);
        }

        /// <summary>
        /// 接收到文件夹的SubList时，处理更新目录结构
        /// </summary>
        /// <param name="param"></param>
        /// <returns></returns>
        public virtual bool ProcFilesResponseEx(FileManagerParamBase param)
		{
			return _transFileList != null && _transFileList.UpdateSubList(param);
		}

		/// <summary>
		/// 接收到文件传输响应
		/// </summary>
		/// <param name="param"></param>
		/// <returns></returns>
		public virtual bool ProcFilesTransferResponse(FileManagerParamBase param)
		{
			return _transFileList != null && _transFileList.ProcFileTransferResp(param);
		}

		public virtual void SetDestCreateFolderPath(string label, string destFolder, string srcFolder)
		{
			_trsCreateFolderInfo.Label = label??"";
			_trsCreateFolderInfo.DestFolder = destFolder ?? "";
			_trsCreateFolderInfo.SrcFolder = srcFolder ?? "";
		}

		public virtual string PackFilePath(string root, string folder)
		{
			if (string.IsNullOrEmpty(folder)) {
				return root;
			}
			return string.Format("{0}{1}{2}", root, SlashChar, folder);
		}

		public void SetUpdateListEvent(bool signaled)
		{
			if (signaled) {
				_eventUIUpdateList.Set();
			}
			else {
				_eventUIUpdateList.Reset();
			}
		}

		/// <summary>
		/// The event auto-resets, so one Set releases only one waiter.
		/// </summary>
		public bool WaitForUpdateListEventFinished(int timeout)
		{
			return _eventUIUpdateList.WaitOne(timeout);
		}

		#region Protected Functions

		protected int AddInfo(FileListFileInfo flFileInfo, byte type)
		{
			if (flFileInfo == null) {
				return -1;
			}

			// Only Drive, Dir and File are accepted. A type without any of them returns -2, and a
			// null entry returns -1.
			if ((type & ((byte)(FInfoType.File | FInfoType.Dir|FInfoType.Drive))) == 0) {
				return -2;
			}
			
			lock (_lockObj) {
				// Drives are kept apart from the raw list, so RawIdx and CateIdx are both the
				// index in _lstDrive.
				if ((type & (byte)FInfoType.Drive) != 0) {
					flFileInfo.RawIdx	= flFileInfo.CateIdx
										= _lstDrive.Count;
					_lstDrive.Add(flFileInfo);
				}
				else {

					if ((type & (byte)FInfoType.Dir) != 0) {
						flFileInfo.CateIdx	= _lstDir.Count;
						_lstDir.Add(flFileInfo);
					}
					else {
						// CateSize on a file records how many folders came before it. Callers that
						// index _lstRawData rely on folders being added before files.
						flFileInfo.CateSize	= _lstDir.Count;
						flFileInfo.CateIdx	= _lstFile.Count;
						_lstFile.Add(flFileInfo);
					}

					// RawIdx is the position in _lstRawData, which holds folders and files in the
					// order they were added.
					flFileInfo.RawIdx		=  _lstRawData.Count;
					_lstRawData.Add(flFileInfo);
				}
			}
			return flFileInfo.RawIdx;
		}
		#endregion
	}


}
