/*
 * Turns a money amount into Vietnamese words followed by a currency unit. SpellTienCore rounds the
 * amount and formats it into five three-digit groups plus three decimals. It spells each group
 * through SubSpellVN with that group's scale word, then appends the currency name. For any
 * currency other than VND it also appends the first two decimals with a fraction unit. The glb
 * parameters let callers replace the word for a zero tens digit, the word for a final four and the
 * fraction unit name.
 */
using System;

namespace HoaDonBangKeToXML_V2 {
    class SpellTien {

        /// <summary>
        /// Zero returns early, and negatives recurse on the absolute value with a prefix. Example,
        /// 1005 VND: the groups 000,000,000,001,005 give "một nghìn " then "không trăm linh năm ",
        /// and the result is "Một nghìn không trăm linh năm đồng".
        /// </summary>
        public string SpellTienCore(double Number, string sMa, string sTen, double glbIsSoLeVAT, string glbDocNgoaiTePhanLe, string glbDocZeroVND, string glbDocSo4VND)
        {
            if (Number == 0)
            {
                return "Không " + (sMa == "VND" ? "đồng" : sTen);
            }
            bool seenNonZeroGroup = false;
            string maTienTe = sMa.ToUpper();
            if (maTienTe == "VND")
            {
                // Rounding to whole units happens only for VND with glbIsSoLeVAT zero, e.g. 1234.5
                // becomes 1235; otherwise the format below rounds to three decimals.
                if (glbIsSoLeVAT == 0)
                {
                    Number = Math.Round(Number, 0, MidpointRounding.AwayFromZero);
                }
            }
            if (Number < 0)
            {
                return "(Âm) " + this.SpellTienCore(Math.Abs(Number), sMa, sTen, glbIsSoLeVAT, glbDocNgoaiTePhanLe, glbDocZeroVND, glbDocSo4VND);
            }
            // The caret is a literal separator, so each group starts four characters after the
            // previous one: 123456.789 formats as 000^000^000^123^456.789, and each Substring(4)
            // below drops one group and its separator.
            string digits = string.Format("{0:000^000^000^000^000.000}", Number);
            string group = digits.Substring(0, 3);
            // isDocSoKhong stays true unless this is the first non-zero group, so a zero hundreds
            // digit is spoken as a placeholder only inside the number, never at its start.
            bool isDocSoKhong = true;
            if (group != "000")
            {
                if (!seenNonZeroGroup)
                {
                    seenNonZeroGroup = true;
                    isDocSoKhong = false;
                }
            }
            // The top group is thousands of billions: "nghìn" before the billions group, "nghìn tỷ" when that group is empty.
            string spelled = this.SubSpellVN(group, digits.Substring(4, 3) == "000" ? "nghìn tỷ " : "nghìn ", glbDocZeroVND, glbDocSo4VND, isDocSoKhong);
            digits = digits.Substring(4);
            group = digits.Substring(0, 3);
            isDocSoKhong = true;
            if (group != "000")
            {
                if (!seenNonZeroGroup)
                {
                    seenNonZeroGroup = true;
                    isDocSoKhong = false;
                }
            }
            spelled += this.SubSpellVN(digits.Substring(0, 3), "tỷ ", glbDocZeroVND, glbDocSo4VND, isDocSoKhong);
            digits = digits.Substring(4);
            group = digits.Substring(0, 3);
            isDocSoKhong = true;
            if (group != "000")
            {
                if (!seenNonZeroGroup)
                {
                    seenNonZeroGroup = true;
                    isDocSoKhong = false;
                }
            }
            spelled += this.SubSpellVN(digits.Substring(0, 3), "triệu ", glbDocZeroVND, glbDocSo4VND, isDocSoKhong);
            digits = digits.Substring(4);
            group = digits.Substring(0, 3);
            isDocSoKhong = true;
            if (group != "000")
            {
                if (!seenNonZeroGroup)
                {
                    seenNonZeroGroup = true;
                    isDocSoKhong = false;
                }
            }
            spelled += this.SubSpellVN(digits.Substring(0, 3), "nghìn ", glbDocZeroVND, glbDocSo4VND, isDocSoKhong);
            digits = digits.Substring(4);
            group = digits.Substring(0, 3);
            isDocSoKhong = true;
            if (group != "000")
            {
                if (!seenNonZeroGroup)
                {
                    isDocSoKhong = false;
                }
            }
            spelled += this.SubSpellVN(digits.Substring(0, 3), "", glbDocZeroVND, glbDocSo4VND, isDocSoKhong);
            string donvi;
            if (maTienTe == "VND")
            {
                donvi = "đồng";
            }
            else
            {
                donvi = sTen;
            }
           
            // For every currency the fraction unit is "cents" unless glbDocNgoaiTePhanLe is
            // non-empty.
            string donvi2;
            if (maTienTe == "USD")
            {
                donvi2 = "cents";
                if (!string.IsNullOrEmpty(glbDocNgoaiTePhanLe))
                {
                    donvi2 = glbDocNgoaiTePhanLe;
                }
            }
            else
            {
                donvi2 = "cents";
                if (!string.IsNullOrEmpty(glbDocNgoaiTePhanLe))
                {
                    donvi2 = glbDocNgoaiTePhanLe;
                }
            }

            // Empty spelled text means every group was zero, so no currency name is added and the
            // amount may still be read from its fraction alone.
            if (spelled != "")
            {
                spelled = spelled + " " + donvi;
            }
            if (maTienTe != "VND")
            {
                // What remains is the three decimals; prefixing 0 makes SubSpellVN read only the
                // first two as tens and units, e.g. .789 reads as bảy mươi tám followed by the
                // fraction unit.
                digits = digits.Substring(4);
                if (SubSpellVN("0" + digits.Substring(0, 3), donvi2, glbDocZeroVND, glbDocSo4VND, false) != "")
                {
                  
                        spelled = ((spelled.Trim() != "") ? (spelled + " và " + this.SubSpellVN("0" + digits.Substring(0, 3), donvi2, glbDocZeroVND, glbDocSo4VND, false)) : this.SubSpellVN("0" + digits.Substring(0, 3), donvi2, glbDocZeroVND, glbDocSo4VND, false));
                   
                }
            }
            // The spelled text is empty when rounding leaves no group or fraction, which reads as
            // zero; capitalising only the first letter keeps the rest as spelled.
            if (spelled.Trim() == "")
            {
                return "Không " + donvi;
            }
            spelled = spelled.Trim().Substring(0, 1).ToUpper() + spelled.Trim().Substring(1);
            // Joining pieces that each end in a space can leave double spaces, which are collapsed
            // here in a single pass.
            return spelled.Replace("  ", " ");
        }

        /// <summary>
        /// Spells one three-digit group as hundreds, tens and units, then appends donvi only when
        /// some word was produced, so an all-zero group adds nothing, not even its scale word.
        /// </summary>
        private string SubSpellVN(string vStr, string donvi, string glbDocZeroVND, string glbDocSo4VND, bool isDocSoKhong = false)
        {
            string ret = "";
            switch (vStr.Substring(0, 1))
            {
                case "1": ret = "một trăm "; break;
                case "2": ret = "hai trăm "; break;
                case "3": ret = "ba trăm "; break;
                case "4": ret = "bốn trăm "; break;
                case "5": ret = "năm trăm "; break;
                case "6": ret = "sáu trăm "; break;
                case "7": ret = "bảy trăm "; break;
                case "8": ret = "tám trăm "; break;
                case "9": ret = "chín trăm "; break;
                // A zero hundreds digit is spoken only when the tens or units are non-zero and the
                // caller asked for it.
                case "0": if (vStr.Substring(1) != "00" & isDocSoKhong) ret = "không trăm "; break;
            }
            switch (vStr.Substring(1, 1))
            {
                case "1": ret = ret + "mười "; break;
                case "2": ret = ret + "hai mươi "; break;
                case "3": ret = ret + "ba mươi "; break;
                case "4": ret = ret + "bốn mươi "; break;
                case "5": ret = ret + "năm mươi "; break;
                case "6": ret = ret + "sáu mươi "; break;
                case "7": ret = ret + "bảy mươi "; break;
                case "8": ret = ret + "tám mươi "; break;
                case "9": ret = ret + "chín mươi "; break;
                case "0":
                    // A zero tens digit before a non-zero unit inserts glbDocZeroVND or the
                    // default linh, but only after a spoken hundreds, e.g. 105 gives một trăm linh
                    // năm while 005 at the start gives năm.
                    if (vStr.Substring(2, 1) != "0")
                    {
                        if (!string.IsNullOrEmpty(glbDocZeroVND))
                        {
                            if (!string.IsNullOrEmpty(ret))
                                ret = ret + glbDocZeroVND.Trim() + " ";
                          
                        }
                        else
                        {
                            ret = ret + (ret == "" ? "" : "linh ");
                        }
                    }
                    break;
            }
            switch (vStr.Substring(2, 1))
            {
                case "1":
                    // After a tens digit of two or more the unit one becomes mốt, e.g. 21 is hai
                    // mươi mốt; after zero or ten it stays một.
                    if (vStr.Substring(1, 1) == "0" || vStr.Substring(1, 1) == "1")
                        ret = ret + "một ";
                    else
                        ret = ret + "mốt ";
                    break;
                case "2": ret = ret + "hai "; break;
                case "3": ret = ret + "ba "; break;
                case "4":
                    var txt = "";
                    // A non-empty glbDocSo4VND overrides the unit four; otherwise four is bốn when
                    // alone or after mười, e.g. 14, and tư after other tens or a hundreds digit,
                    // e.g. 24 or 104.
                    if (!Common.CheckNullString(glbDocSo4VND).Trim().Equals(""))
                        txt = glbDocSo4VND.Trim();
                    else
                    {
                        if ((vStr.Substring(0, 1) == "0" && vStr.Substring(1, 1) == "0") || vStr.Substring(1, 1) == "1")
                            txt = "bốn";
                        else
                            txt = "tư";
                    }
                    txt = txt.Trim();
                    ret = ret + string.Format("{0} ", txt);
                    break;
                // After a non-zero tens digit five becomes lăm, e.g. 15 is mười lăm.
                case "5": if (vStr.Substring(1, 1) != "0") ret = ret + "lăm "; else ret = ret + "năm "; break;
                case "6": ret = ret + "sáu "; break;
                case "7": ret = ret + "bảy "; break;
                case "8": ret = ret + "tám "; break;
                case "9": ret = ret + "chín "; break;
            }
            ret = ret + (ret == "" ? "" : donvi);
            return ret;
        }
    }
}
