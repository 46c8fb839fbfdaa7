using System;
using System.Web;

namespace BRAVOVIA.WebServiceDongBo
{
    /// <summary>
    /// The site's application: at start it configures log4net from web.config and loads the
    /// settings, which runs the licence check. LoadApp writes its log and reads cert.xml in Log/.
    /// </summary>
    public class Global : HttpApplication
    {
        protected void Application_Start(object sender, EventArgs e)
        {
            log4net.Config.XmlConfigurator.Configure();
            ServiceDongBo.Common.LogPath = HttpRuntime.AppDomainAppPath + "Log";
            ServiceDongBo.Common.LoadApp();
        }
    }
}
