using System;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    partial class LMUOption
    {
        /// <summary>
        /// Lays the controls out from the .resx before the Load handlers run (see ResourceLayout).
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            ResourceLayout.Apply(this);
            base.OnLoad(e);
        }
    }
}
