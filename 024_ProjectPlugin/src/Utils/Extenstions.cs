/*
 * Extension helpers for the plugin's file and DMS handling. GetFilePathByRule builds a file name
 * from a folder's naming rule. It cleans the rule and the attribute values through
 * FileNameCorrector, renames the file on disk, and holds names in DMS-mapped folders under 127
 * characters. Path lookups first ask Dms.Provider directly. Failing that, they derive a
 * working-folder root with GetWorkingFolderLwr and match it against logged-in connections.
 * Messages go to Ump.Provider. The remaining helpers clone WinForms controls and carry attachment
 * names over from an earlier list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DmsApi;
using DmsApi.Interfaces;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Properties;
using ProjectPlugin.ProjectCmdHandlers;
using Document = Autodesk.Revit.DB.Document;
using Path = System.IO.Path;
using Win = System.Windows.Forms;

namespace ProjectPlugin.Utils
{
	public static class Extenstions
	{
		/// <summary>
		/// Builds a new T with its parameterless constructor and copies each public, writable
		/// instance property of the static type T. WindowTarget is skipped. The copy is shallow:
		/// reference values are shared, and children and event handlers are not carried over.
		/// </summary>
		public static T Clone<T>(this T controlToClone) where T : Win.Control
		{
			PropertyInfo[] controlProperties = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance);

			T instance = Activator.CreateInstance<T>();

			foreach (PropertyInfo propInfo in controlProperties)
			{
				if (!propInfo.CanWrite)
					continue;

				if (propInfo.Name != "WindowTarget")
					propInfo.SetValue(instance, propInfo.GetValue(controlToClone, null), null);
			}

			return instance;
		}

		internal class FileNameCorrector : PwdiProjectPresentation.Parameters.IParameterCorrector
		{
			/// <summary>
			/// Collects the parameter names whose values had characters replaced, so a warning can
			/// be written once per attribute after ApplyParameters.
			/// </summary>
			public HashSet<string> ModifiedParams = new HashSet<string>();

			public void Correct(string paramName, ref string paramValue)
			{
				var res = CorrectFileChars(paramValue);
				if (!string.Equals(paramValue, res))
					ModifiedParams.Add(paramName);
				paramValue = res;
			}

			/// <summary>
			/// Replaces each invalid file-name character with '_', so "A/B:C" becomes "A_B_C". The
			/// input must not be null.
			/// </summary>
			public static string CorrectFileChars(string input)
			{
				foreach (char c in System.IO.Path.GetInvalidFileNameChars())
				{
					input = input.Replace(c, '_');
				}
				return input;
			}
		}

		public static string GetFilePathByRule(this ProjectFolder folder, string filepath, Dictionary<string, string> attributes)
		{
			var newFileName = filepath;

			if (!string.IsNullOrEmpty(folder.NamingRule))
			{
				// With a rule but no path, an error is logged and the empty input is returned
				// unchanged.
				if (string.IsNullOrEmpty(filepath))
				{
					Ump.Provider.WriteError(String.Format(LocalizedStrings.Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0___for___1__, folder.NamingRule, filepath), true);
					return newFileName;
				}
				try
				{
					// The rule is cleaned before it is applied. A changed rule only raises a
					// warning and is still used in its cleaned form.
					var rule = FileNameCorrector.CorrectFileChars(folder.NamingRule);
					if (!string.Equals(rule, folder.NamingRule))
						Ump.Provider.WriteWarning(String.Format(LocalizedStrings.Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0____illegal_characters, folder.NamingRule), true);

					var c = new FileNameCorrector();
					var newName = Application.Instance.ProjectViewModel.ParameterProvider.ApplyParameters(rule, attributes, c);
					// print warnings
					foreach (string paramName in c.ModifiedParams)
					{
						Ump.Provider.WriteWarning(string.Format(LocalizedStrings.Extenstions_GetNameByRule_Attribute___0____icontains_illegal_characters, paramName), true);
					}

					if (string.IsNullOrEmpty(newName))
					{
						Ump.Provider.WriteError(
							String.Format(LocalizedStrings.Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0___for___1__, folder.NamingRule, filepath),
							true);
					}
					else
					{
						// The check covers the generated name before the extension is added. A
						// length of 127 or more keeps the original path.
						if (folder.IsPwMapped &&
							newName.Length >= 0x7F /* Project Wise does not support to create files with name of more than 127 chars */)
						{
							Ump.Provider.WriteError(
								String.Format(LocalizedStrings.Extenstions_GetNameByRule_Can_t_use_template_applied_file_name___0___as_it_exceeds_maximum_size___2____the_original_file_name___1___will_be_used_instead, newName, Path.GetFileName(filepath), 0x7F),
								true);
						}
						else
						{
							var fileInfo = new FileInfo(filepath);

							if (fileInfo.Directory != null)
							{
								// The directory and extension are kept. For example, C:\w\a.rvt
								// with the name "P-01" becomes C:\w\P-01.rvt.
								var newPath = Path.Combine(fileInfo.Directory.FullName, newName + fileInfo.Extension);
								// The file is touched only if it exists and the target differs
								// ignoring case. A missing source still yields the computed path.
								if (fileInfo.Exists && !string.Equals(fileInfo.FullName, newPath, StringComparison.OrdinalIgnoreCase))
								{
									// Any existing target is deleted so that MoveTo can succeed.
									// If the move fails, CopyTo leaves the original file in place.
									if (File.Exists(newPath))
										File.Delete(newPath);
									try
									{
										fileInfo.MoveTo(newPath);
									}
									catch
									{
										fileInfo.CopyTo(newPath);
									}
								}

								newFileName = newPath;
							}
						}
					}
				}
				catch
				{
					// On any exception, newFileName keeps whatever value it held, which is the
					// original path unless the rename step completed.
					Ump.Provider.WriteError(String.Format(LocalizedStrings.Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0___for___1__, folder.NamingRule, filepath), true);
				}
			}

			// Outside DMS-mapped folders no length limit applies. Mapped folders check the full
			// file name, extension included.
			if (!folder.IsPwMapped)
				return newFileName;

			var newFileNameOnly = Path.GetFileName(newFileName);
			if (newFileNameOnly == null || newFileNameOnly.Length < 0x7F)
				return newFileName;

			var fileName = Path.GetFileName(filepath);
			if (fileName == null)
				return newFileName;

			if (fileName.Length >= 0x7F)
			{
				var ext = Path.GetExtension(fileName);
				// The stem is cut so that stem plus extension is exactly 127 characters. With
				// ".rvt" the stem keeps 123. Only the returned path changes; nothing is renamed on
				// disk here.
				var shortName = Path.GetFileNameWithoutExtension(fileName).Substring(0, 0x7F - ext.Length) + ext;

				Ump.Provider.WriteWarning(
					String.Format(LocalizedStrings.Extenstions_GetNameByRule_File_name___0___exceeds_maximum_size___2___and_it_will_be_shortened_to___1__, fileName, shortName, 0x7F),
					true);

				var folderOfFilepath = Path.GetDirectoryName(filepath);
				if (folderOfFilepath != null)
					newFileName = Path.Combine(folderOfFilepath, shortName);
			}
			else
			{
				// The original name fits the limit, so the method reverts to it. A renamed file is
				// moved back only when the original path no longer exists.
				Ump.Provider.WriteError(
					String.Format(LocalizedStrings.Extenstions_GetNameByRule_Can_t_use_template_applied_file_name___0___as_it_exceeds_maximum_size___2____the_original_file_name___1___will_be_used_instead, newFileNameOnly, fileName, 0x7F),
					true);
				if (File.Exists(newFileName) && !File.Exists(filepath))
					File.Move(newFileName, filepath);
				newFileName = filepath;
			}
			return newFileName;
		}
		
		/// <summary>
		/// For "C:\PW\dms0123\ver1\a.rvt", the directory lowercases to "c:\pw\dms0123\ver1". The
		/// "ver1" level is stepped over, and because "dms0123" starts with "d", its parent "c:\pw"
		/// is returned. Otherwise the result is null. Lowercasing makes these prefix checks and
		/// later comparisons case-insensitive.
		/// </summary>
		public static string GetWorkingFolderLwr(this string path)
		{
			if (path == null)
				return null;

			var workingFolder = Path.GetDirectoryName(path);
			if (workingFolder == null)
				return null;

			var res = workingFolder.ToLower();

			if (string.IsNullOrEmpty(res))
				return null;

			// jump to above Ver_n folder
			if (Path.GetFileName(res).StartsWith("ver")) 
				res = Path.GetDirectoryName(res);

			// dms201 or d202 
			var folder = Path.GetFileName(res);
			if (folder != null && (folder.StartsWith("dms") || folder.StartsWith("d")))
				return Path.GetDirectoryName(res);

			return null;
		}

		/// <summary>
		/// Asks the provider first. For a DMS-looking path it then finds a logged-in connection
		/// whose full, lowercased working folder equals the derived root, and asks that connection.
		/// An exception from one connection only moves on to the next.
		/// </summary>
		public static string GetOdmaidWithConnectionSwitch(this string path)
		{
			var odmaid = Dms.Provider.OdmaIdFromPath(path);
			if (!string.IsNullOrEmpty(odmaid))
				return odmaid;

			if (!PwdiProjectPresentation.DmsExtenstions.LooksLikeDmsPath(path))
				return null;

			var itempath = GetWorkingFolderLwr(path);

			if (string.IsNullOrEmpty(itempath))
				return null;

			foreach (var connection in Dms.Provider.Connections.Where(c => c.IsLoggedIn))
			{
				try
				{
					var connectionPath = connection.WorkingFolder;
					if (string.IsNullOrEmpty(connectionPath))
						continue;

					connectionPath = Path.GetFullPath(connectionPath).ToLower();

					if (connectionPath == itempath)
						return connection.OdmaIdFromPath(path);
				}
				catch
				{
					// ignored
				}
			}

			return null;
		}

		public static Folder GetFolderWithConnectionSwitch(this string  path)
		{
			if (string.IsNullOrEmpty(path))
				return null;

			path = Path.GetFullPath(path);
			var folder = Dms.Provider.FolderFromPath(path);

			if (!Folder.IsNullOrNotDms(folder))
				return folder;

			var pathWithFile = path;

			// A trailing separator gets a dummy file name appended, so the file-based helpers
			// treat the last segment as the folder. "C:\PW\dms1\" becomes "C:\PW\dms1\somefile",
			// which yields the root "c:\pw".
			if (pathWithFile.EndsWith("\\"))
				pathWithFile = Path.Combine(path, "somefile");

			if (!PwdiProjectPresentation.DmsExtenstions.LooksLikeDmsPath(pathWithFile))
				return Folder.NotDmsFolder;

			var itempath = GetWorkingFolderLwr(pathWithFile);

			if (string.IsNullOrEmpty(itempath))
				return Folder.NotDmsFolder;

			// Unlike the document-ID lookup, exceptions from a connection are not caught here. A
			// matching connection leads to a second provider query with the same path.
			foreach (var connection in Dms.Provider.Connections.Where(c => c.IsLoggedIn))
			{
				var connectionPath = connection.WorkingFolder;

				if (connectionPath == null)
					continue;

				connectionPath = Path.GetFullPath(connectionPath).ToLower();

				if (connectionPath == itempath)
					return Dms.Provider.FolderFromPath(path);
			}

			return null;
		}


		/// <summary>
		/// Copies Name and AttachmentType onto each new attachment from the first existing one with
		/// the same AttachmentId. Unmatched attachments keep their values. The list is changed in
		/// place and returned. A null existing list returns the input untouched.
		/// </summary>
		public static System.Collections.Generic.List<Attachment> UpdatePropertiesByExisting(this System.Collections.Generic.List<Attachment> newAttachments, System.Collections.Generic.List<Attachment> existingAttachments)
		{
			if(existingAttachments == null)
				return  newAttachments;

			// attachment attributes may have been changed
			//  apply existing names in case if attribute mapping was disabled or folder mapping may have changed
			foreach (var newAttachment in newAttachments)
			{
				var existing = existingAttachments.FirstOrDefault(at => at.AttachmentId == newAttachment.AttachmentId);
				if (existing != null)
				{
					newAttachment.Name = existing.Name;
					newAttachment.AttachmentType = existing.AttachmentType;
				}
			}
			return newAttachments;
		}
	}
}
