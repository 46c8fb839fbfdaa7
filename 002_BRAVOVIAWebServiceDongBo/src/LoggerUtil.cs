/*
 * Static log4net wrapper that configures log4net from XML on first use and caches one logger per
 * logging method. Error and Info each keep their own ILog, created from the class name passed on
 * the first call, and later calls reuse that logger whatever name they pass.
 */
namespace BRAVOVIA.WebServiceDongBo
{
    using log4net;

    public class LoggerUtil
    {
        private static ILog aLog = null;
        /// <summary>
        /// The private constructor prevents instances, so all use goes through the static members.
        /// </summary>
        private LoggerUtil() { }

        public static void Error(string pClassName, object pMessage)
        {
            // Error writes through aLog1 at Info level, not Error level.
            if (aLog1 == null)
            {
                log4net.Config.XmlConfigurator.Configure();
                aLog1 = log4net.LogManager.GetLogger(pClassName);
            }
            aLog1.Info(pMessage);
        }
        private static ILog aLog1 = null;
        public static void Info(string pClassName, object pMessage)
        {
            if (aLog == null)
            {
                log4net.Config.XmlConfigurator.Configure();
                aLog = log4net.LogManager.GetLogger(pClassName);
            }
            aLog.Info(pMessage);
        }

        public static void Close(string pClassName)
        {
            // Only aLog, which Info sets, is checked, so nothing is closed after Error calls
            // alone. The logger is looked up by the given name, which may differ from the cached
            // one.
            if (aLog != null)
            {

                log4net.ILog aLogTemp = log4net.LogManager.GetLogger(pClassName);
                log4net.Repository.Hierarchy.Logger l = (log4net.Repository.Hierarchy.Logger)aLogTemp.Logger;
                l.CloseNestedAppenders();
            }
        }
    }
}
