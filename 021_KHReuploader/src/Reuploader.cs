/*
 * Re-uploads diary attachments whose earlier upload failed, in three passes that share one KHData
 * instance and one clock offset measured at the start. The first pass reads pending DATSuccess
 * rows, writes their stored bytes to a local recovery file and copies it to the network store. The
 * second pass copies recovery files that the handler's rows already name. The third uploads files
 * in a local backup folder when their embedded timestamp is newer than the database's last
 * recorded change, and deletes them when they are stale or cannot be parsed. Most steps swallow
 * their exceptions, and false comes back only when a query returns no data set.
 */
using System;
using System.IO;
using System.Data;
using System.Data.OleDb;
using System.Collections.Generic;
using GalvoNix;
using GarlaZo;

namespace KHReuploader
{
    public class Reuploader
    {
        private static string msOutlookRecoveryFolder;

        /// <summary>
        /// Returns false when the clock query or either stored-procedure call yields a null data
        /// set; in every other case, including swallowed exceptions, the result is true.
        /// </summary>
        public static bool ReuploadFailedFiles(string sHandler)
        {
          KHData        otkData            = null;
          DataSet       otds               = null;
          // Stays zero when the clock measurement throws, so database and local times are then
          // compared directly.
          TimeSpan      otsTimeAdjustment  = TimeSpan.FromSeconds(0);

          #region Calculate time adjustment if on AZURE

          try
          {
            otkData                 = new KHData();
            otkData.CurrentHandlerCode   = sHandler;

            // GETDATE() gives the database server's current time, which is compared with this
            // machine's clock below.
            otds                    = otkData.FillDataSetFromStatementWithoutTransaction("SELECT GETDATE() AS [NOW]");
            if (otds == null)
            {
              return false;
            }
            DateTime otmNow         = (DateTime)otds.Tables[0].Rows[0]["NOW"];
            DateTime otmComputerNow = DateTime.Now;

            // DateTime.ToLocalTime treats a value of unspecified kind as UTC, so on Azure the
            // server's UTC clock is shifted into local time before the offset is taken.
            if (otkData.IsThisAnAzureDb)
            {
              otmNow                = otmNow.ToLocalTime();
            }

            // Positive when the server runs ahead. Example: server 10:00:30 and local 10:00:00
            // give an offset of +30 seconds.
            otsTimeAdjustment       = otmNow.Subtract(otmComputerNow);
          }
          catch
          {
          }
          finally
          {
            if (otds != null)
            {
              otds.Dispose();
            }
            otds = null;
          }

          #endregion

          try
          {
            // Each row supplies TrackReference and FILEPATH for an attachment whose version 0
            // upload is still pending.
            otds       = otkData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPFailedDiaryAttachments]");
            if (otds == null)
            {
              return false;
            }
            string     sOutLook = string.Empty;
            foreach (DataRow odrRow in otds.Tables[0].Rows)
            {
              // The folder is cached after the first call. An empty result fails Directory.Exists,
              // so every row is skipped when the folder is unavailable.
              sOutLook  = OutlookRecoveryFolder();
              if (Directory.Exists(sOutLook))
              {
                sOutLook    = Path.Combine(sOutLook, DateTime.Now.ToString("yyyyMMddHHmmss"));
                try
                {
                  // Builds folder\stamp + reference + extension. Example: stamp 20240105093000,
                  // reference 1234 and ".docx" give "20240105093000" followed by "1234.docx". The
                  // reference keeps names distinct within the same second.
                  sOutLook  = sOutLook + odrRow["TrackReference"].ToString() + Path.GetExtension(odrRow["FILEPATH"].ToString());
                }
                catch
                {
                  sOutLook  = string.Empty;
                }
                // Empty only when reading the row's fields threw. The stored bytes are then
                // cleared without attempting an upload.
                if (string.IsNullOrEmpty(sOutLook))
                {
                  try
                  {
                    string sSQL = "UPDATE [DSU] SET [DSU].[FileData] = NULL From [dbo].[DATSuccess] [DSU] WHERE [DSU].[TrackReference] = " + odrRow["TrackReference"].ToString() + " AND [DSU].[Version] = 0";
                    otkData.ExecuteStatement(sSQL, true);
                  }
                  catch
                  {
                  }
                }
                else
                {
                  string sSQL   = null;
                  // When the network store already holds this reference's version 0 file, the
                  // pending row is deleted rather than uploaded again.
                  if (NetworkSecurity.FileExists((int)odrRow["TrackReference"], 0, (string)odrRow["FILEPATH"]))
                  {
                    sSQL        = "DELETE [DSU] From [dbo].[DATSuccess] [DSU] WHERE [DSU].[Trackreference] = " + odrRow["TrackReference"].ToString() +  " AND [DSU].[Version] = 0";
                    otkData.ExecuteStatement(sSQL, true);
                  }
                  else
                  {
                    // Only rows with Status 0 are read. If none match, Rows[0] throws, the catch
                    // below swallows it, and the row is left for a later run.
                    sSQL           = "SELECT [DSU].[FileData] From [dbo].[DATSuccess] [DSU] WHERE [DSU].[Trackreference] = " + odrRow["TrackReference"].ToString() +  " AND [DSU].[Version] = 0 AND [DSU].[Status] = 0";
                    DataSet  ods   = null;

                    try
                    {
                      ods          = otkData.FillDataSetFromStatementWithoutTransaction(sSQL);
                      // The bytes are written to the local recovery file, which stays in the
                      // folder after the copy.
                      File.WriteAllBytes(sOutLook, (byte[])ods.Tables[0].Rows[0]["FileData"]);

                      bool   bSuccess    = false;
                      Exception oxError  = null;
                      NetworkSecurity.FileCopy(sOutLook, (int)odrRow["TrackReference"], 0, ref bSuccess, ref oxError);

                      // On failure the DATSuccess row is left unchanged, so the next run tries
                      // again. On success the bytes are dropped and Status 1 marks the row done.
                      if (bSuccess)
                      {
                        sSQL      = "UPDATE [DSU] SET [DSU].[FileData] = NULL, [DSU].[Status] = 1 From [dbo].[DATSuccess] [DSU] WHERE [DSU].[TrackReference] = " + odrRow["TrackReference"].ToString() +  " AND [DSU].[Version] = 0";
                        otkData.ExecuteStatement(sSQL, true);
                      }
                    }
                    catch
                    {
                    }
                    finally
                    {
                      if (ods != null)
                      {
                        ods.Dispose();
                      }
                      ods = null;
                    }
                  }
                }
              }
            }

            try
            {
              otds.Dispose();
            }
            catch
            {
            }
            otds = null;

            // The handler code is passed as a VarChar of at most 10 characters to select only this
            // handler's rows.
            OleDbParameter  parHandler = new OleDbParameter("Handler", OleDbType.VarChar, 10);
            parHandler.Value    = sHandler;
            OleDbParameter[] aparParams  = { parHandler };
            otds       = otkData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPMyFailedDiaryAttachments]", aparParams);
            if (otds == null)
            {
              return false;
            }

            foreach (DataRow   odrRow in otds.Tables[0].Rows)
            {
              // RecoveryFile is a local path to a copy already saved on this machine.
              string sFileName = (string)odrRow["RecoveryFile"];
              string sSQL      = null;

              // The file is already on the network for this reference, so only the pending row is
              // removed.
              if (NetworkSecurity.FileExists((int)odrRow["TrackReference"], 0, (string)odrRow["UNCFILEPATH"]))
              {
                sSQL             = "DELETE [DSU] From [dbo].[DATSuccess] [DSU] WHERE [DSU].[Trackreference] = " + odrRow["TrackReference"].ToString() +  " AND [DSU].[Version] = 0";
                otkData.ExecuteStatement(sSQL, true);
              }
              else if (File.Exists(sFileName))
              {
                DataSet  ods    = null;

                try
                {
                  bool   bSuccess    = false;
                  Exception oxError  = null;
                  NetworkSecurity.FileCopy(sFileName, (int)odrRow["TrackReference"], 0, ref bSuccess, ref oxError);

                  if (bSuccess)
                  {
                    sSQL      = "UPDATE [DSU] SET [DSU].[FileData] = NULL, [DSU].[Status] = 1 From [dbo].[DATSuccess] [DSU] WHERE [DSU].[TrackReference] = " + odrRow["TrackReference"].ToString() +  " AND [DSU].[Version] = 0";
                    otkData.ExecuteStatement(sSQL, true);
                  }
                }
                catch
                {
                }
                finally
                {
                  if (ods != null)
                  {
                    ods.Dispose();
                  }
                  ods = null;
                }
              }
            }

            try
            {
              if (otds != null)
              {
                otds.Dispose();
              }
              otds = null;
            }
            catch
            {
              otds = null;
            }

            string sUserRecoveryBackup = string.Empty;
            try
            {
              // The backup pass runs only when %LocalAppData%\Evlavel\RecoveryBackup already
              // exists. It is never created here.
              sUserRecoveryBackup  = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
              sUserRecoveryBackup  = Path.Combine(sUserRecoveryBackup, "Evlavel", "RecoveryBackup");
              if (!Directory.Exists(sUserRecoveryBackup))
              {
                sUserRecoveryBackup = string.Empty;
              }
            }
            catch
            {
              sUserRecoveryBackup  = string.Empty;
            }

            if (!string.IsNullOrEmpty(sUserRecoveryBackup))
            {
              // A failure to list the folder leaves an empty array, so the loop does nothing.
              String[]     asFiles      = new string[0];
              List<string> osFiles      = new List<string>();
              try
              {
                asFiles    = Directory.GetFiles(sUserRecoveryBackup);
              }
              catch
              {
                asFiles    = new string[0];
              }

              try
              {
                foreach (string sFile in asFiles)
                {
                  DateTime odtModified = File.GetLastWriteTime(sFile);
                  // Files written in the last two minutes are left for a later run.
                  if (odtModified.AddMinutes(2) <= DateTime.Now)
                  {
                    osFiles.Add(sFile);
                  }
                }

                // Sorting the full paths makes the processing order follow file-name order.
                osFiles.Sort();
                int  nMax   = osFiles.Count;
                for (int n = 0; n < nMax; n++)
                {
                  string sFile = osFiles[n];
                         sFile = Path.GetFileNameWithoutExtension(sFile);
                  string sDownloadFile = string.Empty;
                  string sReference    = string.Empty;
                  try
                  {
                    // The last 14 characters of the name without extension must be a
                    // yyyyMMddHHmmss stamp. A name shorter than 14 characters or a stamp that does
                    // not parse throws, and the outer catch deletes the file. Example:
                    // "Letter_123420240105093000.docx" gives reference 1234 and download name
                    // "Letter_1234.docx".
                    DateTime odtModified = DateTime.ParseExact(sFile.Substring(sFile.Length - 14), "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture);
                    sFile                = sFile.Substring(0, sFile.Length - 14);
                    sDownloadFile        = sFile + Path.GetExtension(osFiles[n]);

                    // Takes the text after the last underscore. With no underscore, LastIndexOf
                    // gives -1, so the whole name is tried. A non-numeric reference becomes "0",
                    // and nRef stays 0.
                    sReference           = sFile.Substring(sFile.LastIndexOf("_") + 1);
                    int  nRef            = 0;
                    if (!int.TryParse(sReference, out nRef))
                    {
                      sReference         = "0";
                    }

                    // Names without an underscore are neither uploaded nor deleted, so they stay
                    // in the folder and are revisited on every run.
                    if (sFile.LastIndexOf("_") >= 0)
                    {
                      sFile              = sFile.Substring(0, sFile.LastIndexOf("_"));
                      OleDbParameter parReference = new OleDbParameter("TrackReference", OleDbType.Integer);
                      parReference.Value          = nRef;
                      OleDbParameter parFile      = new OleDbParameter("FileName", OleDbType.VarChar, 255);
                      parFile.Value               = sDownloadFile;

                      OleDbParameter[] aparParameters = { parReference, parFile };
                      try
                      {
                        try
                        {
                          // The stored procedure is tried first. If it throws or returns null, the
                          // inline query below computes the same two columns.
                          otds  = otkData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetLastDATModifyDate]", aparParameters);
                        }
                        catch
                        {
                          otds  = null;
                        }
  
                        if (otds == null)
                        {
                          // Finds the attachment by reference and file name, then the latest
                          // access entry whose comment starts with Inserted, Created or Updated.
                          // It returns one row with FILEPATH and AccessDate, or zero rows when no
                          // such entry exists.
                          string sSQL  = "DECLARE @TrackReference INT";    sSQL += "\r\n";
                          sSQL += "DECLARE @FilePath       VARCHAR(255)"; sSQL += "\r\n";
                          sSQL += "DECLARE @AccessDate     DATETIME"; sSQL += "\r\n";
                          sSQL += ""; sSQL += "\r\n";
                          sSQL += "SELECT @TrackReference = [DAT].[TrackReference],"; sSQL += "\r\n";
                          sSQL += "       @FilePath       = [DAT].[FILEPATH]"; sSQL += "\r\n";
                          sSQL += "  FROM [dbo].[DiaryAttachments] [DAT]"; sSQL += "\r\n";
                          sSQL += " WHERE [DAT].[TrackReference] = " + sReference; sSQL += "\r\n";
                          // Single quotes in the file name are doubled for the SQL literal. The
                          // pattern matches any FILEPATH that ends in a backslash followed by the
                          // download name.
                          sSQL += "   AND [DAT].[FILEPATH] LIKE '%\\" + (sDownloadFile.Replace("'", "''")) + "'"; sSQL += "\r\n";
                          sSQL += ""; sSQL += "\r\n";
                          sSQL += "IF @TrackReference IS NOT NULL"; sSQL += "\r\n";
                          sSQL += "  BEGIN"; sSQL += "\r\n";
                          sSQL += "      SELECT TOP 1 "; sSQL += "\r\n";
                          sSQL += "             @AccessDate = [DAA].[AccessDate]"; sSQL += "\r\n";
                          sSQL += "        FROM [dbo].[DiaryAttachmentAccess] [DAA]"; sSQL += "\r\n";
                          sSQL += "       WHERE [DAA].[TrackReference] = @TrackReference"; sSQL += "\r\n";
                          sSQL += "         AND (   [DAA].[Comment] LIKE 'Inserted%'"; sSQL += "\r\n";
                          sSQL += "              OR [DAA].[Comment] LIKE 'Created%'"; sSQL += "\r\n";
                          sSQL += "              OR [DAA].[Comment] LIKE 'Updated%')"; sSQL += "\r\n";
                          sSQL += "    ORDER BY [DAA].[AccessDate] DESC"; sSQL += "\r\n";
                          sSQL += "  END"; sSQL += "\r\n";
                          sSQL += ""; sSQL += "\r\n";
                          sSQL += "IF @AccessDate IS NULL"; sSQL += "\r\n";
                          sSQL += "  BEGIN"; sSQL += "\r\n";
                          sSQL += "    SELECT TOP 0"; sSQL += "\r\n";
                          sSQL += "           CONVERT(VARCHAR(255), '')  AS [FILEPATH],"; sSQL += "\r\n";
                          sSQL += "           CONVERT(DATETIME, NULL)    AS [AccessDate]"; sSQL += "\r\n";
                          sSQL += "  END"; sSQL += "\r\n";
                          sSQL += "ELSE"; sSQL += "\r\n";
                          sSQL += "  BEGIN"; sSQL += "\r\n";
                          sSQL += "    SELECT @FilePath                  AS [FILEPATH],"; sSQL += "\r\n";
                          sSQL += "           @AccessDate                AS [AccessDate]"; sSQL += "\r\n";
                          sSQL += "  END";
                          otds  = otkData.FillDataSetFromStatementWithoutTransaction(sSQL);
                        }

                        if (otds != null)
                        {
                          // Zero rows means the database has no usable change date, so the backup
                          // file is deleted in the else branch below.
                          if (otds.Tables[0].Rows.Count > 0)
                          {
                            DateTime odtAccess = (DateTime)otds.Tables[0].Rows[0]["AccessDate"];
                            // The same UTC-to-local conversion used for the clock offset is
                            // applied here when the database is Azure.
                            if (NetworkSecurity.IsAzureDatabase)
                            {
                              odtAccess        = odtAccess.ToLocalTime();
                            }

                            // The offset moves the server time onto this machine's clock. Example:
                            // with an offset of +30 s, access 10:00:30 becomes 10:00:00. A file
                            // stamp of 10:00:10 is newer, so the file is saved; a stamp of
                            // 09:59:50 is stale, and the file is deleted.
                            if (odtAccess.AddSeconds(-otsTimeAdjustment.TotalSeconds) < odtModified)
                            {
                              bool bSuccess    = false;
                              // The file is deleted only after a successful save. A failed save
                              // keeps it for a retry on the next run.
                              NetworkSecurity.FileSaveRecoveredFile(Int32.Parse(sReference), (string)otds.Tables[0].Rows[0]["FilePath"], osFiles[n], sHandler, ref bSuccess);
                              if (bSuccess)
                              {
                                try
                                {
                                  // Clearing attributes such as read-only first is needed, because
                                  // File.Delete throws on a read-only file.
                                  File.SetAttributes(osFiles[n], FileAttributes.Normal);
                                }
                                catch
                                {
                                }
                                try
                                {
                                  File.Delete(osFiles[n]);
                                }
                                catch
                                {
                                }
                              }
                            }
                            else
                            {
                              try
                              {
                                File.SetAttributes(osFiles[n], FileAttributes.Normal);
                              }
                              catch
                              {
                              }
                              try
                              {
                                File.Delete(osFiles[n]);
                              }
                              catch
                              {
                              }
                            }
                          }
                          else
                          {
                            try
                            {
                              File.SetAttributes(osFiles[n], FileAttributes.Normal);
                            }
                            catch
                            {
                            }
                            try
                            {
                              File.Delete(osFiles[n]);
                            }
                            catch
                            {
                            }
                          }
                        }
                      }
                      catch
                      {
                        // Any exception while querying or saving discards the backup file instead
                        // of retrying it.
                        try
                        {
                          File.SetAttributes(osFiles[n], FileAttributes.Normal);
                        }
                        catch
                        {
                        }
                        try
                        {
                          File.Delete(osFiles[n]);
                        }
                        catch
                        {
                        }
                      }
                      finally
                      {
                        // otds is reused for each file, so it is disposed here before the next
                        // iteration.
                        if (otds != null)
                        {
                          otds.Dispose();
                        }
                        otds = null;
                      }
                    }
                  }
                  catch
                  {
                    // Reached when the name is too short or its stamp fails to parse, as well as
                    // on other errors. The file is then removed.
                    try
                    {
                      File.SetAttributes(osFiles[n], FileAttributes.Normal);
                    }
                    catch
                    {
                    }
                    try
                    {
                      File.Delete(osFiles[n]);
                    }
                    catch
                    {
                    }
                  }
                }
              }
              catch
              {
              }
            }
          }
          catch
          {
          }
          finally
          {
            // Releases the last data set and the KHData instance shared by all passes, whether the
            // passes finished or threw.
            if (otds != null)
            {
              otds.Dispose();
            }
            otds = null;
            if (otkData != null)
            {
              otkData.Dispose();
            }
            otkData = null;
          }
            return true;
        }

        /// <summary>
        /// Returns %LocalAppData%\Evlavel\OutlookRecovery, creating missing subfolders. The result
        /// is cached, and an empty string means unavailable.
        /// </summary>
        private static string OutlookRecoveryFolder()
        {
            // A non-null cache, including an empty string, is returned without touching the file
            // system.
            if (msOutlookRecoveryFolder != null)
            {
                return msOutlookRecoveryFolder;
            }

            string sFolder  = String.Empty;
            // Empty is cached before the attempt, so a failed or throwing attempt is not repeated
            // on later calls.
            msOutlookRecoveryFolder = String.Empty;

            try
            {
                sFolder   = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                // Without a local application data folder, no subfolders are created and the
                // cached empty string stands.
                if (!Directory.Exists(sFolder))
                {
                    return String.Empty;
                }
                sFolder  = Path.Combine(sFolder, "Evlavel");
                if (!Directory.Exists(sFolder))
                {
                  Directory.CreateDirectory(sFolder);
                }
                sFolder  = Path.Combine(sFolder, "OutlookRecovery");
                if (!Directory.Exists(sFolder))
                {
                  Directory.CreateDirectory(sFolder);
                }
                msOutlookRecoveryFolder = sFolder;
            }
            catch
            {
            }

            return msOutlookRecoveryFolder;
        }
    }
}
