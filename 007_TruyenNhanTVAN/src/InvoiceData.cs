/*
 * Plain carrier of three settable values: a return message, an integer error and invoice data.
 */
using System.Data.SqlClient;
using System.Security.Cryptography;
using ServiceEntities;

namespace TruyenNhanTVAN
{
    public class InvoiceData
    {
        public string returnMessage { get; set; }
        public int error { get; set; }
        public string data { get; set; }// du lieu hoa don
    }
}
