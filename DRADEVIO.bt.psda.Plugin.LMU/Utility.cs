/*
 * Static helpers for the plugin: finding the entry assembly's directory, testing whether a path or
 * its parent directory exists, and resetting fonts across a form's control tree. InitFormStyle
 * stores Control.DefaultFont in a shared static field that InitFont reads, so InitFont does
 * nothing until InitFormStyle has run at least once.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Drawing;

namespace DRADEVIO.bt.psda.Plugin.LMU
{

    /// <summary>
    /// OpenAPIPlugin 内で使用するユーティリティ関数をまとめたクラスです。
    /// </summary>
    public static class Utility
    {
        public static string GetModulePath()
        {
            Assembly tAssembly = Assembly.GetEntryAssembly();
            // GetEntryAssembly returns null when the process has no managed entry point, for
            // example when hosted from unmanaged code; callers then get an empty string instead of
            // an exception.
            if (tAssembly == null) return "";

            return Path.GetDirectoryName(tAssembly.Location);

        }

        #region Util
        /// <summary>
        /// 引数 strPath に指定されたファイルへのディレクトリパスが有効（かつ存在する）か判定します。
        /// </summary>
        /// <returns>
        /// ファイルへのディレクトリパスが有効（かつ存在する）である場合に <c>true</c>、
        /// それ以外の場合に <c>false</c> を返します。
        /// </returns>
        /// <param name="strPath">ディレクトリパスが渡された場合は、指定の存在確認を行います。<br/>
        /// ファイルへのパスが渡された場合は、ファイルのフルパスからディレクトリの部分を切り出して存在確認を行います。</param>
        /// <param name="bDirectory">ファイルかディレクトリか、のフラグ。<br/>true = strPath の親ディレクトリの存在を確認<br/>false = strPath のファイルの存在を確認</param>
        public static bool IsExistPath(string strPath, bool bDirectory)
        {
            // Only the empty string is rejected here; a null path reaches the FileInfo
            // constructor, which throws ArgumentNullException.
            if (strPath == String.Empty) return false;
            FileInfo finfo = new FileInfo(strPath);
            if (bDirectory)
            {
                // Directory is the parent of strPath, so for "C:\a\b" this checks whether "C:\a"
                // exists, not "b" itself.
                return finfo.Directory.Exists;
            }
            else
            {
                return finfo.Exists;
            }
        }
        #endregion

        #region style

        private static System.Drawing.Font defaultFont = null;

        public static void InitFormStyle(System.Windows.Forms.Form target)
        {
            //Designerでorg.設定しても実行時PC環境によりDefaltFontになるため、
            //プログラムでDefault設定を再設定しています
            defaultFont = System.Windows.Forms.Control.DefaultFont;
            // Only the form's child controls are restyled; the form's own Font is not changed.
            InitFont(target.Controls);
        }

        private static void InitFont(System.Windows.Forms.Control.ControlCollection targetList)
        {

            if (targetList != null && defaultFont != null)
            {
                System.Drawing.FontStyle fStyle;
                foreach (Control ctrl in targetList)
                {
                    fStyle = ctrl.Font.Style;
                    // The new font takes its family and size from the default but keeps each
                    // control's own style, so a bold label stays bold.
                    ctrl.Font = new Font(defaultFont, fStyle);
                    // Recursing into each control's children reaches controls nested inside panels
                    // and group boxes at any depth.
                    InitFont(ctrl.Controls);
                }
            }
        }
        #endregion

        
    }
}
