using System;
using DongBoBusiness;

namespace EinvoiceDongBoClient
{
    public class Program
    {
        public static void Main(string[] args)
        {
            // Settings must load before the sync call, which depends on them.
            Common.LoadApp_V2();
            
            Console.WriteLine("dong bo hoa don");

          
                DongBoBusiness.DongBoHoaDon_Website_V2();
        }
    }
}
