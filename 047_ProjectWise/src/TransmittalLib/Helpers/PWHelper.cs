using BRIRIBEX.Model.Enum;
using BTSTypes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.IO;

namespace TransmittalLib.Helpers
{
  public static class PWHelper
  {
    private static readonly Regex s_pwDocUriPattern = new Regex(@"^pw://.+D\{([0-9a-f\-]+)\}$", RegexOptions.IgnoreCase);

    public static string GetExternalDocId(Guid docId)
    {
      if (docId == Guid.Empty)
        return null;
      return string.Format("{0:D}_{1}", FileSourceType.ProjectWiseExternal, docId);
    }

    /// <summary>
    /// Returns ProjectWise source binding id, or an empty Guid if the file isn't bound to ProjectWise.
    /// </summary>
    public static Guid GetPWBindingId(IEnumerable<FileBinding> bindings)
    {
      if (bindings == null)
        return Guid.Empty;
      var pwDocBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
      return pwDocBinding == null ? Guid.Empty : pwDocBinding.Id;
    }

    public static Guid GetPWDocId(string externalId, string fileUri = null)
    {
      if(string.IsNullOrEmpty(externalId))
      {
        if (!string.IsNullOrEmpty(fileUri))
        {
          var match = s_pwDocUriPattern.Match(fileUri);
          Guid docId;
          if (match.Success && Guid.TryParse(match.Groups[1].Value, out docId))
            return docId;
        }
        return Guid.Empty;
      }

      var prefix = string.Format("{0:D}_", FileSourceType.ProjectWiseExternal);
      Guid externalDocId;
      if (externalId.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)
        && Guid.TryParse(externalId.Substring(prefix.Length), out externalDocId))
      {
        return externalDocId;
      }
      return Guid.Empty;
    }

    /// <summary>
    /// Returns ProjectWise document id from source binding, or an empty Guid if the file isn't bound to ProjectWise.
    /// </summary>
    public static Guid GetPWDocId(IEnumerable<FileBinding> bindings)
    {
      if (bindings == null)
        return Guid.Empty;

      var pwDocBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
      if (pwDocBinding != null)
      {
        Guid PwDocId;
        if (Guid.TryParse(pwDocBinding.BindingUrl, out PwDocId))
        {
          return PwDocId;
        }
      }

      return Guid.Empty;
    }
    /// <summary>
    /// Returns File sequenceNo from source binding, or -1 if the file isn't bound to ProjectWise.
    /// </summary>
    public static int GetPWDocSequence(IEnumerable<FileBinding> bindings)
    {
      if (bindings == null)
        return -1;

      var pwDocBinding = bindings.FirstOrDefault(x => x.BindingType == FileSourceType.ProjectWiseExternal);
      return pwDocBinding == null ? -1 : GetPWDocSequence(pwDocBinding.Revision);
    }

    /// <summary>
    /// Returns -1 if sequence no is missing or negative
    /// </summary>
    public static int GetPWDocSequence(int? revision)
    {
      if (revision == null || revision < 0)
        return -1;
      else
        return (int)revision;
    }
    
    public static string GetFileType(BTSTypes.File file)
    {
      if (file.Type != null)
        return file.Type.Value.ToString();

      // for unknown file types (i.e. "doc" directly exported from ProjectWise as new document) - use extension from file name
      var fileType = Path.GetExtension(file.Name);
      return fileType == null ? "" : fileType.Trim('.');
    }
  }
}
