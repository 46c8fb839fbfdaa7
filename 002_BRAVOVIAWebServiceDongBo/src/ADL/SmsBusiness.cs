/*
 * Posts a form-encoded SMS request over HTTP and reports the outcome through ref parameters.
 * HttpPostSMS first writes the body, then reads the Code and Desc headers of the response.
 * Failures map to local codes: 10 when writing fails, 11 when there is no response, and 12 when
 * reading or parsing the response fails. The method returns true only when the server's Code
 * header is 0.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    using System.IO;
    using System.Net;
    using System.Text;

    public class SmsBusiness
    {
        #region Methods
        /// <summary>
        /// Code and Des always receive a value before any return. DaGui reports whether the write
        /// step was passed, as set in the finally block.
        /// </summary>
        public static bool HttpPostSMS(string uri, string parameters, ref int Code, ref string Des, ref bool DaGui)
        {
            DaGui = false;
            var request = WebRequest.Create(uri);
            // The timeout is in milliseconds, so 100000 is 100 seconds, and it applies to both
            // GetRequestStream and GetResponse.
            request.Timeout = 100000;
            request.ContentType = "application/x-www-form-urlencoded";
            request.Method = "POST";
            // Encoding.ASCII replaces each non-ASCII character with '?', so parameters must
            // already be URL-encoded to ASCII.
            byte[] postBytes = Encoding.ASCII.GetBytes(parameters);
            Stream requestStream = null;
            try
            {
                // Only WebException is caught in this block, so any other exception from writing
                // propagates to the caller after the finally block runs.
                request.ContentLength = postBytes.Length;
                requestStream = request.GetRequestStream();
                requestStream.Write(postBytes, 0, postBytes.Length);
            }
            catch (WebException ex)
            {
                LoggerUtil.Error(("HttpPostSMS"), ex);
                Code = 10;
                Des = "Lỗi Pos sms: " + ex.Message + ";" + ex.StackTrace;
                return false;
            }
            finally
            {
                if (requestStream != null)
                    requestStream.Close();
                // Because this runs in finally, DaGui becomes true even on the WebException path
                // that returns Code 10.
                DaGui = true;
            }

            try
            {
                var resultResponse = request.GetResponse();
                if (resultResponse == null)
                {
                    Code = 11;
                    Des = "Không có phản hồi";
                    return false;
                }
                else
                {
                    // A Code or Desc header that is absent, or a Code that is not an integer,
                    // throws and is caught below.
                    Code = int.Parse(resultResponse.Headers["Code"].ToString());
                    Des = resultResponse.Headers["Desc"].ToString();
                    resultResponse.Close();
                    // For example, header Code=0 returns true, while Code=5 returns false and
                    // passes 5 and the server's Desc back to the caller.
                    return Code == 0 ? true : false;
                }
            }
            catch (Exception ex)
            {
                LoggerUtil.Error(("HttpPostSMS"), ex);
                // Reached when GetResponse throws, including on HTTP error statuses, or when a
                // header is missing or not numeric. Any Code already parsed is overwritten with
                // 12.
                Code = 12;
                Des = "Lỗi phản hồi";
                return false;
            }
        }
        #endregion
    }
}
