/*
 * Shows one docked label listing the name, version, company and description of the add-in that
 * opens it, filled when the host initialises the control.
 */
using System;
using System.Windows.Forms;
using PWID;
using PWUtil4;

namespace PWDiagnosisDeviceStateManager.GUI
{
    /// <summary>About window of the add-in (PW_FRM_ABOUT): name, version, company and description of the add-in that opens it.</summary>
    public class ctrlAbout : ctrlPWBase
    {
        private readonly Label mText = new Label { Dock = DockStyle.Fill, Padding = new Padding(8) };

        public ctrlAbout() { Controls.Add(mText); }

        public override bool IPACTwareControl_Initialise(IPACTwareControlEvents eventsink, IPACTwareDescriptor srcobj, PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
            IPACTwareInfomation info = srcobj as IPACTwareInfomation;
            // Without the information interface the label stays empty, but initialisation still
            // returns true.
            if (info != null)
            {
                // The version is read from the descriptor, not from the information interface.
                mText.Text = string.Join(Environment.NewLine, info.Name, "Version " + srcobj.version, info.Company, info.Description);
                if (eventsink is IPACTwareWindow) ((IPACTwareWindow)eventsink).Caption = info.Name;
            }
            return true;
        }
    }
}
