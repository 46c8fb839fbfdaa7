using System;

namespace EinvoiceDongBoClient
{
    public class Program
    {
        public static void Main(string[] args)
        {
            // Settings must load before the sync call, which depends on them.
            Common.LoadApp_V2();
            
            Console.WriteLine("dong bo hoa don");


            // The first argument names the public sync job of DongBoBusiness to run.
            if (args.Length > 0)
                typeof(DongBoBusiness).GetMethod(args[0]).Invoke(null, null);
            else
                DongBoBusiness.DongBoHoaDon_Website_V2();
        }
    }
}
