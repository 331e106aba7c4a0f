namespace SharePointPlugin
{
  using System.IO;

    public class Logger
    {
        private static string logDirectory = string.Empty;

        /// <summary>
        /// Logs information message.
        /// </summary>
        /// <param name="message">Message to log</param>
        public static void info(string message)
        {
            try
            {
                append(message, "INFO");
            }
            catch (System.Exception)
            { }
        }

        /// <summary>
        /// Logs exception message.
        /// </summary>
        /// <param name="operation">Operation being performed.</param>
        /// <param name="e">Exception object</param>
        public static void Error(string operation, System.Exception e)
        {
            try
            {
                string error = string.Format("An exception occurred while trying to {0}. Exception Message:{1}{2}",
                operation, System.Environment.NewLine, e.ToString());
                append(error, "ERROR");
            }
            catch (System.Exception)
            { }
        }

        /// <summary>
        /// Appends the passed to log file.
        /// </summary>
        /// <param name="message">Message to append.</param>
        public static void append(string message, string level)
        {
            try
            {
                string localAppData =
                    System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData);
                logDirectory = localAppData + @"\Bentley\Logs";

                System.DateTime currentDateTime = System.DateTime.Now;

                if (!System.IO.Directory.Exists(logDirectory))
                {
                    System.IO.Directory.CreateDirectory(logDirectory);
                }

                string path = logDirectory + @"\SharePointPlugin.log";
                if (!System.IO.File.Exists(path))
                {
                    try
                    {
                        FileStream fs = System.IO.File.Create(path);
                        fs.Close();
                    }
                    catch
                    {
                        throw new System.Exception("Unable to generate log file.");
                    }
                }

                // Open the log file for writing.
                try
                {
                    StreamWriter FileWriter;
                    FileWriter = System.IO.File.AppendText(path);

                    // Create time stamp and write the message to the output file.	
                    FileWriter.WriteLine(currentDateTime.ToString("dd/MM/yy HH:mm:ss") + " : " + message);
                    FileWriter.Flush();

                    // Close the output file.
                    FileWriter.Close();
                }
                catch (System.Exception)
                { }
            }
            catch (System.Exception)
            { }
        }
    }
}
