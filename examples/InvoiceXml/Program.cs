// Example: prints the e-invoice XML of one invoice, as a caller of CreateHDDTXML does.
//   InvoiceXml.exe "<connection string of the local database>" <DHOADONID>
using System;
using System.Data.SqlClient;
using HoaDonBangKeToXML_V2;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.Error.WriteLine("usage: InvoiceXml <connection string> <invoice id>");
            return 2;
        }
        Common.LogPath = AppDomain.CurrentDomain.BaseDirectory;
        MsgError error = null;
        string xml;
        using (var connection = new SqlConnection(args[0]))
            xml = HoaDonBangKeToXML.HoadonExtensionBusiness.CreateHDDTXML(decimal.Parse(args[1]), ref error, connection, "");
        if (error != null)
        {
            Console.Error.WriteLine(error);
            return 1;
        }
        Console.WriteLine(xml);
        return 0;
    }
}
