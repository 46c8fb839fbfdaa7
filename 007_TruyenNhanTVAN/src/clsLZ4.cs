using K4os.Compression.LZ4;

namespace TruyenNhanTVAN
{
    /// <summary>
    /// Nén / giải nén dữ liệu thông điệp bằng LZ4 (the self-describing pickle format, which keeps
    /// the original length with the compressed bytes).
    /// </summary>
    public static class clsLZ4
    {
        public static byte[] NenDuLieu(byte[] data)
        {
            return LZ4Pickler.Pickle(data);
        }

        public static byte[] GiaiNenDuLieu(byte[] data)
        {
            return LZ4Pickler.Unpickle(data);
        }
    }
}
