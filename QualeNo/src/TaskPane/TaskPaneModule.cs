/*
 * Keeps one PowerPoint custom task pane, and the settings control it hosts, for each document
 * window, keyed by the window's HWND. SettingsPane and customTaskPane both resolve through the
 * active window. customTaskPane first runs CleanTaskPanes, then returns the stored pane or builds
 * one, and SettingsPane falls back to it when no settings control is registered for that window.
 * CleanTaskPanes deletes panes whose window is gone or no longer listed, and re-keys a pane that
 * still belongs to the active window under its current handle. Visibility changes refresh the
 * ribbon's task pane button.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Core;
using NLog;

namespace QualeNo.TaskPane
{
    internal static partial class TaskPaneModule
    {
        private static Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Task panes keyed by the HWND of the PowerPoint window they belong to; stale entries are
        /// pruned by CleanTaskPanes.
        /// </summary>
        private static SortedList<long, CustomTaskPane> customTaskPanes = new SortedList<long, CustomTaskPane>();

        /// <summary>
        /// Settings controls keyed by the same HWND as customTaskPanes and filled through the
        /// SettingsPane setter.
        /// </summary>
        private static SortedList<long, TWATaskPane> settingsPane = new SortedList<long, TWATaskPane>();

        #region Variables
        internal static ICTPFactory myCTPFactoryInst;
        #endregion

        #region Properties
        public static TWATaskPane SettingsPane
        {
            get
            {

                // Return null if there are no Windows
                if (ControlModule.powerPointApp.Windows.Count == 0)
                    return null;

                // Check version of PowerPoint
                if (ControlModule.PowerPointVersion == ControlModule.PowerPointVersionEnum.POWERPOINT_2007)
                {
                    // On PowerPoint 2007 the active window is ignored and the entry with the
                    // lowest handle is returned, since SortedList keeps its keys in order.
                    if (settingsPane.Count > 0)
                        return settingsPane.First().Value;
                    else
                        return null;
                }

                // Lookup and set current settingsPane
                if (settingsPane.ContainsKey(ControlModule.powerPointApp.ActiveWindow.HWND))
                {
                    var ctp = settingsPane[ControlModule.powerPointApp.ActiveWindow.HWND];
                    // A null entry is dropped together with the pane stored under the same handle,
                    // and null is returned.
                    if (ctp == null)
                    {
                        settingsPane.Remove(ControlModule.powerPointApp.ActiveWindow.HWND);
                        if (customTaskPanes.ContainsKey(ControlModule.powerPointApp.ActiveWindow.HWND))
                            customTaskPanes.Remove(ControlModule.powerPointApp.ActiveWindow.HWND);

                        return ctp;
                    }

                    return settingsPane[ControlModule.powerPointApp.ActiveWindow.HWND];
                }
                else
                {
                    CustomTaskPane currentCTP = null;
                    // Reading customTaskPane cleans stale panes and builds one for this window if
                    // needed, which is why the settings lookup is repeated after it. Otherwise the
                    // pane's ContentControl is cast to TWATaskPane, and that cast throws if it
                    // holds another control type.
                    currentCTP = customTaskPane;

                    if (currentCTP == null)
                        return null;

                    if (settingsPane.ContainsKey(ControlModule.powerPointApp.ActiveWindow.HWND))
                        return settingsPane[ControlModule.powerPointApp.ActiveWindow.HWND];
                    else
                        return (TWATaskPane)currentCTP.ContentControl;
                }
            }
            set
            {
                // Null is ignored rather than clearing the entry; a non-null value adds or
                // replaces the control for the active window.
                if (value != null)
                {
                    if (settingsPane.ContainsKey(ControlModule.powerPointApp.ActiveWindow.HWND))
                    {
                        settingsPane[ControlModule.powerPointApp.ActiveWindow.HWND] = value;
                    }
                    else
                    {
                        settingsPane.Add(ControlModule.powerPointApp.ActiveWindow.HWND, value);
                    }
                }
            }
        }

        internal static CustomTaskPane customTaskPane
        {
            get
            {
                CustomTaskPane ctp = null;

                // Any exception here is swallowed, so callers get null instead of an error and
                // must check for it.
                try
                {
                    // Remove all old ctps
                    CleanTaskPanes();

                    if (customTaskPanes.ContainsKey(ControlModule.powerPointApp.ActiveWindow.HWND))
                    {
                        ctp = customTaskPanes[ControlModule.powerPointApp.ActiveWindow.HWND];
                    }
                    else
                    {
                        // Create CTP
                        logger.Trace("Creating TaskPane for " + ControlModule.powerPointApp.ActiveWindow.HWND.ToString());
                        ctp = BuildCustomTaskPane(ControlModule.powerPointApp.ActiveWindow.HWND);
                    }
                }
                catch { }



                return ctp;
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// This removes all TaskPanes that are no longer valid and
        /// also moves a remaining TaskPane to the current PowerPoint.Window.
        /// </summary>
        private static void CleanTaskPanes()
        {
            try
            {
                var hwndRemove = new List<long>();

                // Make sure any old taskPanes are removed
                for (int i = 0; i < customTaskPanes.Count;)
                {
                    long hwnd = customTaskPanes.Keys.ElementAt(i);
                    try
                    {
                        if (customTaskPanes[hwnd].Window != null)
                        {
                            i++;
                        }
                        else
                        {
                            logger.Trace("Delete dead reference for " + hwnd.ToString());
                            customTaskPanes[hwnd].Delete();
                            customTaskPanes.Remove(hwnd);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors with this HResult are not logged, while every other error is
                        // logged; in both cases the entry is removed.
                        if (ex.HResult != unchecked((int)0x800A01A8))
                        {
                            logger.Error(ex, "Error in CleanTaskPanes");
                        }
                        // A pane whose object is gone throws again here; its entry is dropped all the same
                        try { customTaskPanes[hwnd].Delete(); } catch { }
                        customTaskPanes.Remove(hwnd);
                    }
                }

                // Hack to update taskpane if it sticks around when changing presentation.
                if (ControlModule.powerPointApp.Windows.Count < 2 && !customTaskPanes.ContainsKey(ControlModule.powerPointApp.ActiveWindow.HWND))
                {
                    // With at most one window open, a pane whose Window is the active window
                    // object, but which is stored under another handle, is moved to the active
                    // window's handle so the lookup in customTaskPane finds it.
                    KeyValuePair<long, CustomTaskPane> found = new KeyValuePair<long, CustomTaskPane>();
                    bool gotMatch = false;
                    foreach (var pair in customTaskPanes)
                    {
                        if (object.ReferenceEquals(pair.Value.Window, ControlModule.powerPointApp.ActiveWindow))
                        {
                            found = pair;
                            gotMatch = true;
                            break;
                        }
                    }
                    if (gotMatch)
                    {
                        logger.Trace("Updating Taskpane " + found.Key + " to " + ControlModule.powerPointApp.ActiveWindow.HWND);
                        customTaskPanes.Remove(found.Key);
                        customTaskPanes.Add(ControlModule.powerPointApp.ActiveWindow.HWND, found.Value);
                    }
                }

                // Add any unknown windows to removal queue
                foreach (var ctp in customTaskPanes)
                {
                    // Windows is 1-based. A pane whose key matches no open window's HWND is queued
                    // rather than removed at once, because removing from customTaskPanes inside
                    // its foreach would throw.
                    int i = 0;
                    bool found = false;
                    for (i = 1; i <= ControlModule.powerPointApp.Windows.Count; i++)
                    {
                        if (ctp.Key == ControlModule.powerPointApp.Windows[i].HWND)
                        {
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                    {
                        hwndRemove.Add(ctp.Key);
                    }
                }
                foreach (long id in hwndRemove)
                {
                    logger.Trace("Removing TaskPane " + id);
                    customTaskPanes[id].Delete();
                    customTaskPanes.Remove(id);
                }
            }
            catch (Exception ex)
            {
                // Any failure here aborts the rest of the cleanup and is only logged, so entries
                // not yet handled remain.
                logger.Error(ex, "Exception occurred in CleanTaskPanes.");
            }
        }
        #endregion

        /// <summary>
        /// Invalidating the control makes the ribbon query its callbacks again, so the task pane
        /// button can reflect the pane's visibility; nothing happens before the ribbon is set.
        /// </summary>
        internal static void CTP_VisibleStateChange(CustomTaskPane taskPane)
        {
            if (ControlModule.ribbon != null)
            {
                ControlModule.ribbon.InvalidateControl("TaskPane.Button");
            }
        }
    }
}
