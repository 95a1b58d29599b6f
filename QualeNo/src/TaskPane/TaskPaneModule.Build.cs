using Microsoft.Office.Core;

namespace QualeNo.TaskPane
{
    internal static partial class TaskPaneModule
    {
        /// <summary> Creates the settings task pane of a PowerPoint window (its control is TWATaskPane, by ProgId). </summary>
        private static CustomTaskPane BuildCustomTaskPane(long hwnd)
        {
            if (myCTPFactoryInst == null)
            {
                return null;
            }
            CustomTaskPane ctp = myCTPFactoryInst.CreateCTP("_DraleZaWebAddin.TWATaskPane", ControlModule.AppName, ControlModule.powerPointApp.ActiveWindow);
            ctp.VisibleStateChange += CTP_VisibleStateChange;
            customTaskPanes.Add(hwnd, ctp);
            SettingsPane = (TWATaskPane)ctp.ContentControl;
            return ctp;
        }
    }
}
