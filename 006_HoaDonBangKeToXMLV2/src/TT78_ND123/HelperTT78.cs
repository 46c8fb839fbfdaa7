/*
 * Holds value-check helpers and a certificate picker. Helper turns empty values into null or
 * rejects them with an exception. SignatureHelper.GetCert opens a hidden owner window and calls
 * GetCertificate, which lets the user choose one certificate from three current-user stores.
 * GetCert then returns the chosen certificate only if it has not expired by date. Both the cancel
 * path and the expired path return null, so callers must check for null.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Windows.Forms;
using System.Xml.Serialization;
using HoaDonBangKeToXML_V2.TT78_ND123;

namespace HoaDonBangKeToXML_V2.TT78_ND123
{
    public class Helper
    {
        /// <summary>
        /// The test is on the value's string form, so "" becomes null while 0 passes through
        /// unchanged because "0" is not empty. A null input is returned as null.
        /// </summary>
        public static object MakeNullIfEmpty(object input)
        {
            if (input != null) if (input.ToString() == "") return null;
            return input;
        }
        /// <summary>
        /// Null and an empty string form both raise the same message. Whitespace such as " " is not
        /// empty here, so it passes and is returned as it is.
        /// </summary>
        public static object ThrowNewErrIfNullOrEmpty(object input)
        {
            if (input == null) throw new Exception("Giá trị là bắt buộc");
            if (input.ToString() == "") throw new Exception("Giá trị là bắt buộc");
            return input;
        }
    }

    public class SignatureHelper
    {
        /// <summary>
        /// The expiry check compares only dates. A certificate whose NotAfter date is today is
        /// still returned; from the next day the user sees a message box and gets null.
        /// </summary>
        public static X509Certificate2 GetCert(string detail = "Chọn chữ ký số", string tittle = "Danh sách chữ ký số")
        {
            // This zero-size, borderless window is hidden from the taskbar and gives the selection
            // dialog a parent handle. It is shown before the dialog and closed as soon as the
            // dialog returns.
            Form frm = new Form();
            frm.StartPosition = FormStartPosition.CenterScreen;
            frm.Width = 0;
            frm.Height = 0;
            frm.FormBorderStyle = FormBorderStyle.None;
            frm.ShowInTaskbar = false;
            frm.Show();
            X509Certificate2 cert = GetCertificate(frm.Handle, tittle, detail);
            frm.Close();
            if (cert == null) return null;
            else if (DateTime.Now.Date > cert.NotAfter.Date)
            {
                string mess = string.Format("Chữ ký số này đã hết hạn sử dụng ngày {0}, vui lòng sử dụng chữ ký số khác.", cert.NotAfter.ToString("dd-MM-yyyy"));
                System.Windows.Forms.MessageBox.Show(mess, "Thông báo", MessageBoxButtons.OK);
                return null;
            }
            else return cert;
        }

        /// <summary>
        /// Merges the TrustedPeople, AddressBook and My stores of the current user into one
        /// collection and shows it in a single-selection dialog. The result is the picked
        /// certificate, or null.
        /// </summary>
        private static X509Certificate2 GetCertificate(IntPtr parentFormHandler, string tittle, string message)
        {
            X509Store store = new X509Store(StoreName.TrustedPeople, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            X509Certificate2Collection store_col = store.Certificates;
            // The TrustedPeople certificates are already in store_col, so the variable store can
            // be reused for the AddressBook store.
            store = new X509Store(StoreName.AddressBook, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            store_col.AddRange(store.Certificates);
            X509Store my_store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            my_store.Open(OpenFlags.ReadOnly);
            store_col.AddRange(my_store.Certificates);
            X509Certificate2 cert = null;
            X509Certificate2Collection collection = X509Certificate2UI.SelectFromCollection(store_col, tittle, message,
                                                                                            X509SelectionFlag.SingleSelection, parentFormHandler);
            // The returned collection is empty when nothing is chosen, which leaves cert null.
            // Otherwise its first and only item is taken.
            if (collection.Count > 0)
            {
                X509Certificate2Enumerator enumerator = collection.GetEnumerator();
                enumerator.MoveNext();
                cert = enumerator.Current;
            }
            store.Close();
            my_store.Close();
            return cert;
        }
    }
}
