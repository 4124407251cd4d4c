/*
 * Performs an in-place self-update from a web directory listing. AutoUpdate backs up the whole
 * program folder, downloads the remote version into a Temp subfolder through GetAllFileFromURL,
 * and renames each live file it will replace to .bak. It then copies Temp over the program folder,
 * restarts the given executable and exits. If any step throws, the .bak files are moved back over
 * the downloaded ones, and StaysInFolder keeps downloaded names inside their target folder.
 */
using System;
using System.Net;
using System.IO;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using Common.Model;
using Newtonsoft.Json;

namespace Common.Utilities
{
    public class UpdateUtils
    {
        public static void AutoUpdate(string projectName, string UpdateCode, UpdatingObj updatingObj, string executablePath)
        {
            //Đơn giản đoạn code để kiểm tra update online bằng cách lấy danh sách từ update/uri 
            //File client nào cũng lấy được projectName, updatingObj.UpdateCode, updatingObj.Version, updatingObj.RootUpdateURL, so sánh UpdateCode
            
            if (UpdateCode != updatingObj.UpdateCode) return;
            string packageName = projectName;
            // Update_V1.0.0: chứa update các file xx.dll....
            string remotePath = updatingObj.RootUpdateURL + packageName + "/Update_" + updatingObj.Version;
            DirectoryInfo sourceDir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);

            // A timestamped backup folder inside the program folder. CopyFilesRecursively skips
            // the subfolder with exactly this name, so the backup is not copied into itself.
            string tmpDir = sourceDir.FullName + "Bak_" + string.Format("{0:ddMMyyyHHmmss}", DateTime.Now) + "_" + updatingObj.Version + "\\";
            DirectoryInfo targetDir = new DirectoryInfo(tmpDir);
            List<string> files = new List<string>();
            try
            {
                if (!Directory.Exists(tmpDir))
                {
                    Directory.CreateDirectory(tmpDir);
                }
                // The full backup is taken before any download, so a failure here ends in the
                // catch with nothing replaced.
                CopyFilesRecursively(sourceDir, targetDir);
                string tmpDirSource = sourceDir.FullName + "Temp\\";
                DirectoryInfo sourceDirTemp = new DirectoryInfo(tmpDirSource);
                // Holds full local paths under Temp\ for each file that downloaded; files that
                // failed are only logged and left out.
                files = GetAllFileFromURL(remotePath, tmpDirSource);

                foreach (string fileFullPath in files)
                {
                    // Removing the Temp\ segment maps each downloaded path to the live file it
                    // replaces.
                    string fileName = fileFullPath.Replace("Temp\\", "");
                    // Each live file is moved to .bak first so that the copy below finds the name
                    // free, because CopyTo without overwrite throws on an existing file.
                    RenameFile(fileName);
                }
                //Sao chép nội dung từ thư mục Temp sang thư mục gốc của chương trình => Thay file mới
                CopyFilesRecursively(sourceDirTemp, sourceDir);

                //Xóa thư mục Temp
                Directory.Delete(tmpDirSource, true);

                // The new process starts before Environment.Exit ends this one without returning.
                System.Diagnostics.Process.Start(executablePath);
                Environment.Exit(0);
            }
            catch (Exception e)
            {
                WriteLog.WriteErrorLog("Exception AutoUpdate: " + targetDir.Name + " " + e.Message);
                // Rollback only touches files that have a .bak beside them: the downloaded copy is
                // deleted and the backup renamed back. New files that had no original stay in
                // place.
                foreach (string fileFullPath in files)
                {
                    string fileName = fileFullPath.Replace("Temp\\", "");
                    try
                    {
                        if (File.Exists(fileName + ".bak"))
                        {
                            if (File.Exists(fileName))
                            {
                                File.Delete(fileName);
                            }
                            File.Move(fileName + ".bak", fileName);
                        }
                    }
                    catch (Exception ex)
                    {
                        WriteLog.WriteErrorLog("Exception Restore: " + fileName + " - " + ex.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Scrapes an HTML directory listing at sourcePath, downloads files, recurses into folders,
        /// and returns the local path of each file saved. If targetDir can't be created or the
        /// listing can't be fetched, it returns what was collected so far.
        /// </summary>
        public static List<string> GetAllFileFromURL(string sourcePath, string targetDir)
        {
            List<string> fileList = new List<string>();

            //Tạo thư mục
            try
            {
                if (!Directory.Exists(targetDir))
                {
                    Directory.CreateDirectory(targetDir);
                }
            }
            catch (Exception e)
            {
                WriteLog.WriteErrorLog("Exception CreateDirectory: " + targetDir + " " + e.Message);
                return fileList;
            }

            using (WebClient client = new WebClient())
            {
                string content = "";
                try
                {
                    content = client.DownloadString(sourcePath);
                    // Walks the page one "</A>" at a time, matching case-sensitively. The loop
                    // stops when none remains or one sits at index 0.
                    while (content.Length > 0 && content.IndexOf("</A>") > 0)
                    {
                        try
                        {
                            int index = content.IndexOf("</A>");
                            string fileAddress = content.Substring(0, index);
                            // The entry name is the text between the last '>' and "</A>", so "<A
                            // HREF="/p/a.dll">a.dll" gives "a.dll".
                            string fileName = fileAddress.Substring(fileAddress.LastIndexOf('>') + 1, fileAddress.Length - fileAddress.LastIndexOf('>') - 1);
                            // Names containing '[' are skipped. A dot marks a file and no dot a
                            // folder, so a file without an extension is treated as a folder, and a
                            // folder name with a dot as a file.
                            if (!fileName.Contains("[") && fileName.Contains(".") && StaysInFolder(targetDir, fileName))
                            {
                                //Là file
                                try
                                {
                                    // The local name comes from the link text, and StaysInFolder
                                    // has already rejected names that would land outside
                                    // targetDir.
                                    client.DownloadFile(sourcePath + "/" + fileName, targetDir + fileName);
                                    fileList.Add(targetDir + fileName);
                                }
                                catch (Exception e)
                                {
                                    WriteLog.WriteErrorLog("DownloadFile: " + e.Message);
                                }

                            }
                            if (!fileName.Contains("[") && !fileName.Contains(".") && StaysInFolder(targetDir, fileName))
                            {
                                //Là thư mục
                                fileList.AddRange(GetAllFileFromURL(sourcePath + "/" + fileName, targetDir + fileName + "\\"));
                            }
                            // Drops the processed entry plus the four characters of "</A>" before
                            // the next search.
                            content = content.Substring(index + 4, content.Length - index - 4);
                        }
                        catch(Exception e)
                        {
                            WriteLog.WriteErrorLog("GetAllFileFromURL: " + e.Message + e.StackTrace);
                        }
                    }
                }
                catch (WebException e)
                {
                    WriteLog.WriteErrorLog("Exception DownloadString : " + sourcePath + " " + e.Message);
                    return fileList;
                }

                return fileList;
            }
        }

        /// <summary>
        /// True only when folder + name resolves strictly below folder, compared
        /// case-insensitively. For folder "C:\app\Temp\", "x.dll" passes, "..\x.dll" resolves to
        /// "C:\app\x.dll" and fails, and an empty name resolves to the folder itself and fails the
        /// length test. Any path error returns false.
        /// </summary>
        private static bool StaysInFolder(string folder, string name)
        {
            try
            {
                string basePath = Path.GetFullPath(folder);
                if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                    basePath += Path.DirectorySeparatorChar;
                string fullPath = Path.GetFullPath(Path.Combine(folder, name));
                return fullPath.Length > basePath.Length && fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The stale .bak is removed first because File.Move throws when the destination exists.
        /// Errors are logged, not thrown, so a file that fails to move stays in place and the later
        /// copy over it fails into AutoUpdate's rollback.
        /// </summary>
        public static void RenameFile(string fileName)
        {
            //Xử lý ghi đè file mới vào file có sẵn
            try
            {
                //Xóa file bak củ tồn tại trước đó(nếu có)
                if (File.Exists(fileName + ".bak"))
                {
                    File.Delete(fileName + ".bak");
                }
                //Vì file đang chạy không bị xóa đi => Đổi tên và tạo file mới ghi đè lên file củ
                if (File.Exists(fileName))
                {
                    File.Move(fileName, fileName + ".bak");
                }

            }
            catch (Exception e)
            {
                WriteLog.WriteErrorLog("Exception ReplaceFile Move : " + fileName + " - " + e.Message);
            }
        }

        public static void DeleteAllFileBak(string URLFolder)
        {
            //Xóa tất cả các file.bak tồn tại tại folder truyền vào
            DirectoryInfo dir = new DirectoryInfo(URLFolder);
            // Searches top-level files only; subfolders are not searched, and one failed delete
            // does not stop the rest.
            FileInfo[] files = dir.GetFiles("*.bak");
            foreach (FileInfo file in files)
            {
                try
                {
                    File.Delete(file.FullName);
                }
                catch (Exception e)
                {
                    WriteLog.WriteErrorLog("DeleteAllFileBak: " + e.Message);
                }
            }

        }

        public static void CopyFilesRecursively(DirectoryInfo sourceDir, DirectoryInfo targetDir)
        {
            // Subfolders sharing targetDir's name are skipped at every level, not only the top.
            foreach (var item in sourceDir.GetDirectories())
                if (item.Name != targetDir.Name)
                    CopyFilesRecursively(item, targetDir.CreateSubdirectory(item.Name));
            // CopyTo without overwrite throws if a file of that name already exists in the target.
            foreach (var file in sourceDir.GetFiles())
                file.CopyTo(Path.Combine(targetDir.FullName, file.Name));
        }
    }
}
