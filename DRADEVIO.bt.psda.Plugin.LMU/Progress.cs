using System;
using System.Threading;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Progress window shown while the registration panel talks to a device (0 to 100 percent).
    /// </summary>
    public partial class Progress : Form
    {
        public Progress()
        {
            InitializeComponent();
            ResourceLayout.Apply(this);
        }

        public void SetPos(int nPos)
        {
            progressBar.Value = Math.Max(progressBar.Minimum, Math.Min(progressBar.Maximum, nPos));
            progressBar.Update();
        }

        public int GetPos()
        {
            return progressBar.Value;
        }

        /// <summary>
        /// Moves the bar step by step up to nPos, letting the window repaint in between.
        /// </summary>
        public void MoveSmooth(int nPos)
        {
            nPos = Math.Max(progressBar.Minimum, Math.Min(progressBar.Maximum, nPos));
            while (progressBar.Value < nPos)
            {
                progressBar.Value = Math.Min(nPos, progressBar.Value + 2);
                progressBar.Update();
                Application.DoEvents();
                Thread.Sleep(5);
            }
            if (progressBar.Value > nPos)
            {
                SetPos(nPos);
            }
        }
    }
}
