/*
 * Extension helpers for string slicing and cleanup, for turning database cell values (including
 * DBNull) into strings, numbers and booleans, for reading files and streams, and for switching WPF
 * element visibility. The methods keep no shared state and can be called in any order. A few build
 * on each other: tobitmapimg checks the file through FileExist, and linetrim splits through
 * SplitSS and filters with DnExist. Many return an empty string, 0, false or null for missing
 * input instead of throwing.
 */
using System;
using System.Data;
using System.IO;
using System.Windows;
using System.Windows.Media.Imaging;
            
namespace WpfApp1
{
    public static class Myexten
    {
        public static string Left(this string Text, int TextLenth)
        {
            // The length is clamped to the text length, so "abc".Left(5) gives "abc" instead of
            // throwing.
            if (Text.Length < TextLenth) TextLenth = Text.Length;
            return Text.Substring(0, TextLenth);
        }

        public static string Right(this string Text, int TextLenth)
        {
            // The length is clamped the same way as in Left, so "abc".Right(2) takes Substring(1,
            // 2) and gives "bc".
            if (Text.Length < TextLenth) TextLenth = Text.Length;
            return Text.Substring(Text.Length - TextLenth, TextLenth);
        }

        public static string Mid(this string Text, int Startint, int Lengthint)
        {

            // A start at or past the end returns the whole text, not an empty string, so
            // "abc".Mid(5, 1) gives "abc"; otherwise the length is cut to what remains.
            if (Startint < Text.Length)
                return Text.Substring(Startint, Math.Min(Lengthint, Text.Length - Startint));
            else
                return Text;
        }

        public static string Mid(this string Text, int Startint)
        {
            if (Startint < Text.Length)
                return Text.Substring(Startint, Text.Length - Startint);
            else
                return Text;
        }

        /// <summary>
        /// Reads from the stream's current position until Read returns 0, copying 4096-byte chunks
        /// into a memory buffer, and returns the bytes gathered.
        /// </summary>
        public static byte[] ToArray2(this Stream stream)
        {
            var data = new byte[4096];
            int readed = 0;
            MemoryStream mem = new MemoryStream();

            while ((readed = stream.Read(data, 0, data.Length)) != 0)
            {
                mem.Write(data, 0, readed);
            }

            return mem.ToArray();
        }

        public static string ext(this string Pathstr)
        {
            // Gives the extension in lower case with its dot, so "C:\a\B.PNG" gives ".png", and
            // gives "" for null or empty paths.
            if (string.IsNullOrEmpty(Pathstr)) return "";
            return Path.GetExtension(Pathstr).ToLower();
        }

        /// <summary>
        /// Returns null when the file is missing or when the BitmapImage constructor throws, for
        /// example on a relative path that cannot form an absolute Uri.
        /// </summary>
        public static BitmapImage tobitmapimg(this string imgpath)
        {
            BitmapImage myBitmapImage = null;
            if (FileExist(imgpath))
            {
                try
                {
                    myBitmapImage = new BitmapImage(new Uri(imgpath, UriKind.Absolute));
                }
                catch (System.Exception)
                {
                    return null;
                }
            }

            return myBitmapImage;
        }

        public static void ColExistAdd(this DataTable ndt,string ColName, Type dty)
        {
            // The check avoids the duplicate-name exception that adding an existing column would
            // raise, so this can be called repeatedly for the same column.
            if (!ndt.Columns.Contains(ColName))
                ndt.Columns.Add(new DataColumn(ColName, dty));
        }

        public static string[] SplitSS(this string intext, string splitstr)
        {
            // Empty entries are kept, so "a,,b".SplitSS(",") gives three items, the middle one
            // empty; the separator may be several characters long.
            return intext.Split(new[] { splitstr }, StringSplitOptions.None);
        }

        public static string Dnt(this Object sdtr)
        {
            if (sdtr.Equals(DBNull.Value)) return "";
            return sdtr.ToString() ?? "";
        }

        public static float Dnfloat(this Object sdtr)
        {
            if (sdtr == null || sdtr.Equals(DBNull.Value)) return 0;
            if(sdtr.GetType()==typeof(string))
            {
                float fl=0;
                if (float.TryParse((string)sdtr,out fl)) return fl;
                return 0;
            }

            return (float)Convert.ToDouble(sdtr==null?0:sdtr);
        }

        public static double Dnval(this Object sdtr)
        {
            if (sdtr == null || sdtr.Equals(DBNull.Value)) return 0;
            if (sdtr.GetType() == typeof(string))
            {
                double dl = 0;
                if (double.TryParse((string)sdtr, out dl)) return dl;
                return 0;
            }

            return Convert.ToDouble(sdtr==null?0:sdtr);
        }

        public static int Dnint(this Object sdtr)
        {
            if (sdtr == null || sdtr.Equals(DBNull.Value)) return 0;
            if (sdtr.GetType() == typeof(string))
            {
                int dl = 0;
                if (int.TryParse((string)sdtr, out dl)) return dl;
                return 0;
            }

            // For non-string values Convert.ToInt32 rounds a fractional value to the nearest even
            // integer, so 2.5 becomes 2 and 3.5 becomes 4.
            return Convert.ToInt32(sdtr==null?0:sdtr);
        }

        public static bool Dnbool(this Object sdtr)
        {
            if (sdtr == null || sdtr.Equals(DBNull.Value)) return false;
            // Convert.ToBoolean treats nonzero numbers as true and accepts only "True" or "False"
            // text in any case.
            return Convert.ToBoolean(sdtr==null?false:sdtr);
        }

        public static bool DnExist(this string sdtr)
        {
            return !string.IsNullOrEmpty(sdtr);
        }

        public static string txtFileRead(this string filepath)
        {
            if (!File.Exists(filepath)) return "";
            return File.ReadAllText(filepath);
        }

        public static string SharpTrim(this string strtxt)
        {
            
            // Keeps the trimmed text before the first '#', so "abc # note" gives "abc" and "#x"
            // gives "". Text without '#' comes back untrimmed.
            if (strtxt.Contains("#"))
            {
                return strtxt.Split('#')[0].Trim();
            }
            return  strtxt;
        }

        public static string SpaceDobuleTrim(this string strtxt)
        {
            // One Replace pass is not enough, because four spaces only shrink to two; the loop
            // repeats until single spaces remain. Tabs are left as they are.
            while (strtxt.Contains("  "))
            {
                strtxt=strtxt.Replace("  ", " ");
            }

            return strtxt.Trim();
        }

        public static bool DnExist(this Object sdtr)
        {
            return !string.IsNullOrEmpty(sdtr == null ? null:sdtr.ToString());
        }

        public static void shw(this UIElement ui)
        {
            // Hidden keeps the element's layout space while Collapsed gives it up; each setter
            // only assigns when the value actually changes.
            if (ui.Visibility != Visibility.Visible) ui.Visibility = Visibility.Visible;
        }

        public static void hid(this UIElement ui)
        {
            if (ui.Visibility != Visibility.Hidden) ui.Visibility = Visibility.Hidden;
        }

        public static void collap(this UIElement ui)
        {
            if (ui.Visibility != Visibility.Collapsed) ui.Visibility = Visibility.Collapsed;
        }

        public static string Addsq(this string sdtr)
        {
            if (sdtr == null) return "";

            if (sdtr.Equals(DBNull.Value)) return "";
            // Doubles single quotes for use inside a SQL string literal, so O'Neil becomes
            // O''Neil.
            return sdtr.Replace("'", "''");
        }

        public static string Addsq(this Object sdtr)
        {
            if (sdtr.Equals(DBNull.Value)) return "";
            return sdtr.ToString().Replace("'", "''");
        }

        public static bool FileExist(this string filespec)
        {
            return File.Exists(filespec);
        }

        public static bool PathExist(this string Path)
        {
            return Directory.Exists(Path);
        }

        public static string oneline(this string text)
        {
            // A "\r\n" pair becomes one space, because \n turns into a space and \r is dropped;
            // tabs are removed without a space.
            return text.Replace("\n", " ").Replace("\r", "").Replace("\t","");
        }

        /// <summary>
        /// 문자열에서 원하는 문자열 사이의 문자 부분 추출하기
        /// </summary>
        /// <param name="sourcetext">소스텍스트</param>
        /// <param name="firstword">기준문자 앞문자</param>
        /// <param name="lastword">기준문자뒤 문자</param>
        /// <returns></returns>
        public static string GulFindOut(this string sourcetext,string firstword,string lastword)
        {
            // Example: "a[b]c" with "[" and "]" gives startnum 1 and endnum 3, so Substring(2, 1)
            // returns "b". If lastword is missing, endnum is -1 and the result is "".
            int startnum = sourcetext.IndexOf(firstword, 0);
            int endnum = 0;

            if (startnum >= 0) 
                endnum = sourcetext.IndexOf(lastword,sourcetext.IndexOf(firstword,0));

            if (startnum >=0 & endnum>=0)
            {
                // endnum equals startnum when lastword is found at the very spot where firstword
                // starts; the text from firstword to the end is then returned.
                if (startnum >= endnum) 
                    return sourcetext.Substring(startnum);
                else 
                    return sourcetext.Substring(startnum + firstword.Length, endnum - startnum - firstword.Length);
            }

            return "";
        }

        /// <summary>
        /// 탭, 엔터코드와 빈 줄 제거
        /// </summary>
        /// <param name="txt"></param>
        /// <param name="SideTrim"></param>
        /// <returns></returns>
        public static string linetrim(this string txt,bool SideTrim=false)
        {
            if (string.IsNullOrEmpty(txt)) return "";
            string linetxt = "";

            txt=txt.Replace("\t", ""); //탭 제거
            txt=txt.Replace("\r", ""); //엔터코드 제거


            string[] lines = txt.SplitSS("\n");
            for (int i = 0; i < lines.Length; i++)
            {
                // Lines made only of whitespace are always dropped, because the check below trims;
                // SideTrim only decides whether the kept lines lose their outer spaces. "a\r\n\r\n
                // b" gives "a\n b".
                if (SideTrim) lines[i] = lines[i].Trim();

                if (lines[i].Trim().DnExist())
                {
                    if (linetxt.Length == 0) linetxt = lines[i]; else linetxt = linetxt + "\n" + lines[i];
                }
            }

            return linetxt;
        }

        /// <summary>
        /// html 테그 지우기 - '>' 다음에 '<'이 찾아 지는 글만 지우기
        /// </summary>
        /// <param name="txt">테그를 지울 글</param>
        /// <returns></returns>
        public static string StripTag(this string txt )
        {
            if (string.IsNullOrEmpty(txt)) return "";

            // Text with neither angle bracket is returned as is, without the br, p or nbsp
            // replacement.
            if ((!txt.Contains(">"))&(!txt.Contains("<")))   return txt;

            string copycode = txt.Replace("<br>","\n").Replace("<p>","\n").Replace("<BR>","\n").Replace("<P>","\n").Replace("&nbsp;"," ");
            int onnum;
            string onstr = "";
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // Each piece after the first began right after a '<'. If it holds a '>', only the text
            // after the first '>' is kept; otherwise it is kept whole, losing just the '<'.
            // "x<b>y</b>z" splits to "x", "b>y", "/b>z" and joins to "xyz".
            string[] splits = copycode.SplitSS("<");

            for(onnum=0;onnum<splits.Length;onnum++)
            {
                onstr=splits[onnum];
                if (onnum > 0 && onstr.Contains(">"))
                {
                    if (onstr.IndexOf(">")<onstr.Length )
                        onstr = onstr.Substring(onstr.IndexOf(">")+1,onstr.Length-onstr.IndexOf(">")-1);
                    else
                        onstr = "";
                }
                else
                {
                    onstr = splits[onnum];
                }
                    

                sb.Append(onstr);
            }
            return sb.ToString();
        }  
    }
}
