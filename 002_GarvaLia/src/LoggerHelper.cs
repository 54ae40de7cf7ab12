/*
 * Builds one log4net logger when the class is first used and offers it both as the static field
 * and through the instance Error method. The repository gets its configuration here only if
 * nothing has configured it yet, so a configuration applied earlier is kept as it is.
 */
using System;
using System.IO;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Layout;

namespace GarvaLia
{
    /// <summary>
    /// Base of the data-access classes: one shared log4net logger whose errors land in GarvaLia.log
    /// beside the program.
    /// </summary>
    public class LoggerHelper
    {
        public static readonly ILog logger = crearLogger();

        private static ILog crearLogger()
        {
            var repository = LogManager.GetRepository(typeof(LoggerHelper).Assembly);
            if (!repository.Configured)
            {
                var layout = new PatternLayout("%date %-5level %message%newline%exception");
                layout.ActivateOptions();
                // MinimalLock holds the file only while each event is written, so other readers
                // can open it between writes, as SqlBaseTests.Log does.
                var appender = new FileAppender
                {
                    File = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GarvaLia.log"),
                    AppendToFile = true,
                    LockingModel = new FileAppender.MinimalLock(),
                    Layout = layout
                };
                appender.ActivateOptions();
                BasicConfigurator.Configure(repository, appender);
            }
            return LogManager.GetLogger(typeof(LoggerHelper));
        }

        public void Error(string message)
        {
            logger.Error(message);
        }
    }
}
