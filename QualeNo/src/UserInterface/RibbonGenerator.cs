/*
 * Builds the Office ribbon customization XML for the add-in as a string and, along the way,
 * records the host PowerPoint version in ControlModule.PowerPointVersion. Create assembles a
 * customUI document from the top down: one tab holding five groups, then three additions to
 * built-in context menus, and serializes the result at the end. Each private helper creates one
 * control element in the parent's owning document, appends it to the parent and returns it, so
 * callers can nest further controls under it. Most controls name string callbacks such as
 * callbackGetVisible or callbackGetImage instead of fixed values, so Office asks the add-in for
 * that state at run time. Where a helper supports it, a null label or tip switches it to the
 * matching get-callback.
 */
using System;
using System.Globalization;
using System.IO;
using System.Xml;

namespace QualeNo.UserInterface
{
    /// <summary>
    /// Keeps no state of its own, so every call to Create builds a fresh document. Each call does
    /// overwrite ControlModule.PowerPointVersion, and it reads ControlModule.powerPointApp.Version,
    /// so that application object must be set before the call.
    /// </summary>
    static class RibbonGenerator
    {
        /// <summary>
        /// Returns the serialized ribbon XML. The order of the AppendChild calls below fixes the
        /// order in which controls appear on the tab and in each context menu.
        /// </summary>
        public static String Create()
        {
            // Make Ribbon UI XML
            XmlDocument ribbonXml = new XmlDocument();
            XmlElement root = ribbonXml.CreateElement("customUI");

            // The 2009/07 customUI namespace is the schema that allows the contextMenus section
            // added further down. The onLoad callback lets the add-in receive the ribbon object
            // when Office loads this markup.
            root.SetAttribute("xmlns", "http://schemas.microsoft.com/office/2009/07/customui");
            root.SetAttribute("onLoad", "onRibbonLoad");
            ribbonXml.AppendChild(root);

            var ribbon = ribbonXml.CreateElement("ribbon");
            // With startFromScratch set to false, the built-in tabs stay and this tab is added
            // alongside them.
            ribbon.SetAttribute("startFromScratch", "false");
            root.AppendChild(ribbon);

            // Add Tab (root menu item)
            var tabs = ribbonXml.CreateElement("tabs");
            ribbon.AppendChild(tabs);

            var mainTabElement = ribbonXml.CreateElement("tab");
            mainTabElement.SetAttribute("id", "Main.Tab");
            double version = 16.0;
            // TryParse sets the out value to 0 when it fails, so the fallback line restores 16.0;
            // an unreadable version string is therefore treated as 2016, not as unknown. The
            // invariant culture lets a "." decimal separator parse under any system locale.
            if (!double.TryParse(ControlModule.powerPointApp.Version, NumberStyles.Float, CultureInfo.InvariantCulture, out version))
                version = 16.0;
            // The cast truncates the fraction, so "15.0" maps to 15 and POWERPOINT_2013. Major
            // numbers without a case here, such as 13 or 17, become POWERPOINT_UNKNOWN.
            switch ((int)version)
            {
                case 11:
                    ControlModule.PowerPointVersion = ControlModule.PowerPointVersionEnum.POWERPOINT_2003;
                    break;
                case 12:
                    ControlModule.PowerPointVersion = ControlModule.PowerPointVersionEnum.POWERPOINT_2007;
                    break;
                case 14:
                    ControlModule.PowerPointVersion = ControlModule.PowerPointVersionEnum.POWERPOINT_2010;
                    break;
                case 15:
                    ControlModule.PowerPointVersion = ControlModule.PowerPointVersionEnum.POWERPOINT_2013;
                    break;
                case 16:
                    ControlModule.PowerPointVersion = ControlModule.PowerPointVersionEnum.POWERPOINT_2016;
                    break;
                default:
                    ControlModule.PowerPointVersion = ControlModule.PowerPointVersionEnum.POWERPOINT_UNKNOWN;
                    break;
            }
            // Only 2010 and 2013 get the tab label upper-cased; 2003, 2007, 2016 and unknown
            // versions get it exactly as written.
            switch (ControlModule.PowerPointVersion)
            {
                case ControlModule.PowerPointVersionEnum.POWERPOINT_2010:
                case ControlModule.PowerPointVersionEnum.POWERPOINT_2013:
                    mainTabElement.SetAttribute("label", "DraleZa".ToUpper());
                    break;
                default:
                    mainTabElement.SetAttribute("label", "DraleZa");
                    break;
            }
            // Visibility of the whole tab is decided at run time by callbackGetVisible, which
            // receives this element's id.
            mainTabElement.SetAttribute("getVisible", "callbackGetVisible");
            tabs.AppendChild(mainTabElement);

            // Office refuses ribbon markup that repeats an id, so every id in this document has to
            // be unique, including ids inside context menus.
            var accountGroup = createGroup(mainTabElement, "Account.Group", Translations.Account);
            // With null for both label and tip, the button takes its text from callbackGetLabel
            // and callbackGetScreentip, so that text can change while PowerPoint runs.
            createButton(accountGroup, "Login.Button", null, null);
            createButton(accountGroup, "Account.Button", Translations.Account, null);

            // Question Group
            var questionGroup = createGroup(mainTabElement, "Create.Group", Translations.Create);
            // Add Menu Button
            var insertMenu = createMenu(questionGroup, "Insert.Menu", Translations.AddQuestion, Translations.AddQuestionTip);
            // Each menu item gets a fixed label and screentip, and every item sends its clicks to
            // callbackOnAction, which has to tell the items apart by id.
            createMenuButton(insertMenu, "MultipleChoice.Button", Translations.MultipleChoice, Translations.MultipleChoiceTip);
            createMenuButton(insertMenu, "ShortAnswer.Button", Translations.ShortAnswer, Translations.ShortAnswerTip);
            createMenuButton(insertMenu, "WordCloud.Button", Translations.Wordcloud, Translations.WordcloudTip);
            createMenuButton(insertMenu, "NumericResponse.Button", Translations.NumericResponse, Translations.NumericResponseTip);
            createMenuButton(insertMenu, "HotSpot.Button", Translations.HotSpot, Translations.HotSpot);
            // Add editing button
            createToggleButton(questionGroup, "TaskPane.Button", Translations.QuestionSettings, Translations.TaskPaneTooltip);

            // Polling Group
            var connectGroup = createGroup(mainTabElement, "Connect.Group", Translations.Polling);
            // Connect and Disconnect both take their labels and screentips from callbacks instead
            // of fixed text.
            createButton(connectGroup, "Connect.Button", null, null);
            createButton(connectGroup, "Disconnect.Button", null, null);
            // The vertical box stacks the drop-down above the small Receivers button, next to the
            // large buttons of the same group.
            var testBox = createBox(connectGroup, "TestBox");
            // The drop-down's item count, item ids, item labels and selected index all come from
            // callbacks, so its choices can change without rebuilding the ribbon.
            createComboBox(testBox, "Polling.Combo", "Polling Source", null);
            createSmallButton(testBox, "Receivers.Button", Translations.Receivers, null);

            // Results Group
            var resultsGroup = createGroup(mainTabElement, "Results.Group", Translations.Results);
            // The menu's entries come from callbackGetMenuContent at run time rather than from
            // child elements built here.
            var gradebookMenu = createDynamicMenu(resultsGroup, "Gradebook.Menu", Translations.Results, Translations.ResultsTip);
            gradebookMenu.SetAttribute("getContent", "callbackGetMenuContent");

            // Tools Group
            var softGroup = createGroup(mainTabElement, "Software.Group", Translations.Software);
            createButton(softGroup, "Settings.Button", Translations.Preferences, Translations.PreferencesTip);
            createButton(softGroup, "Feedback.Button", BelriDex.Translations.Feedback, null);
            createButton(softGroup, "About.Button", Translations.About, Translations.AboutTip);
            createButton(softGroup, "Help.Button", Translations.QuickStartGuide, null);
            createButton(softGroup, "Debug.Button", "Debug", null);

            // Add Context Menus
            var contextMenus = ribbonXml.CreateElement("contextMenus");
            root.AppendChild(contextMenus);

            // Group
            var groupContextMenu = ribbonXml.CreateElement("contextMenu");
            // idMso names a built-in context menu, so these items are added to PowerPoint's own
            // right-click menu for grouped objects instead of defining a new menu. The freeform
            // and shape menus below follow the same pattern.
            groupContextMenu.SetAttribute("idMso", "ContextMenuObjectsGroup");
            contextMenus.AppendChild(groupContextMenu);
            // Each context menu gets its own pair of ids even though the labels repeat, because
            // ids must be unique across the whole document.
            createMenuButton(groupContextMenu, "SaveGroupPosition.MenuItem", Translations.SavePosition, Translations.SavePosition);
            createMenuButton(groupContextMenu, "ClearGroupPosition.MenuItem", Translations.ClearPosition, Translations.ClearPosition);

            // Freeform
            var freeformContextMenu = ribbonXml.CreateElement("contextMenu");
            // Adds the same save and clear pair to the built-in menu for freeform shapes.
            freeformContextMenu.SetAttribute("idMso", "ContextMenuShapeFreeform");
            contextMenus.AppendChild(freeformContextMenu);
            createMenuButton(freeformContextMenu, "SaveFreeformPosition.MenuItem", Translations.SavePosition, Translations.SavePosition);
            createMenuButton(freeformContextMenu, "ClearFreeformPosition.MenuItem", Translations.ClearPosition, Translations.ClearPosition);

            // Shape
            var shapeContextMenu = ribbonXml.CreateElement("contextMenu");
            // Adds the same pair to the built-in menu for ordinary shapes.
            shapeContextMenu.SetAttribute("idMso", "ContextMenuShape");
            contextMenus.AppendChild(shapeContextMenu);
            createMenuButton(shapeContextMenu, "SaveShapePosition.MenuItem", Translations.SavePosition, Translations.SavePosition);
            createMenuButton(shapeContextMenu, "ClearShapePosition.MenuItem", Translations.ClearPosition, Translations.ClearPosition);

            // Return String
            StringWriter stringWriter = new StringWriter();
            // No XML declaration node was added, so WriteTo emits only the customUI element tree.
            XmlTextWriter xmlTextWriter = new XmlTextWriter(stringWriter);
            ribbonXml.WriteTo(xmlTextWriter);
            return stringWriter.ToString();
        }

        #region Button creation

        /// <summary>
        /// A group takes a fixed label but gets its visibility and image from callbacks, so whole
        /// groups can be hidden at run time.
        /// </summary>
        static XmlElement createGroup(XmlElement parent, string id, string label)
        {
            var group = parent.OwnerDocument.CreateElement("group");
            group.SetAttribute("id", id);
            group.SetAttribute("label", label);
            group.SetAttribute("getVisible", "callbackGetVisible");
            group.SetAttribute("getImage", "callbackGetImage");
            parent.AppendChild(group);

            return group;
        }

        /// <summary>
        /// The box carries no label; it only arranges its children vertically.
        /// </summary>
        static XmlElement createBox(XmlElement parent, string id)
        {
            var box = parent.OwnerDocument.CreateElement("box");
            box.SetAttribute("id", id);
            box.SetAttribute("boxStyle", "vertical");
            parent.AppendChild(box);

            return box;
        }

        /// <summary>
        /// The large variant of baseCreateButton. Its only difference from createSmallButton is the
        /// size attribute.
        /// </summary>
        static XmlElement createButton(XmlElement parent, string id, string label, string tip)
        {
            var button = baseCreateButton(parent, id, label, tip);
            button.SetAttribute("getImage", "callbackGetImage");
            button.SetAttribute("size", "large");
            return button;
        }

        /// <summary>
        /// Shared core for standalone buttons. A null label or tip swaps in callbackGetLabel or
        /// callbackGetScreentip, and every button sends clicks to callbackOnAction and gets its
        /// visibility and enabled state from callbacks. It sets no image or size; the callers add
        /// those.
        /// </summary>
        static XmlElement baseCreateButton(XmlElement parent, string id, string label, string tip)
        {
            var button = parent.OwnerDocument.CreateElement("button");
            button.SetAttribute("id", id);
            if (label == null)
            {
                button.SetAttribute("getLabel", "callbackGetLabel");
            }
            else
            {
                button.SetAttribute("label", label);
            }
            if (tip == null)
            {
                button.SetAttribute("getScreentip", "callbackGetScreentip");
            }
            else
            {
                button.SetAttribute("screentip", tip);
            }
            button.SetAttribute("onAction", "callbackOnAction");
            button.SetAttribute("getVisible", "callbackGetVisible");
            button.SetAttribute("getEnabled", "callbackGetEnabled");
            parent.AppendChild(button);

            return button;
        }

        private static XmlElement createSmallButton(XmlElement parent, string id, string label, string tip)
        {
            var button = baseCreateButton(parent, id, label, tip);
            button.SetAttribute("getImage", "callbackGetImage");
            button.SetAttribute("size", "normal");
            return button;
        }

        /// <summary>
        /// Unlike baseCreateButton, it always writes the screentip attribute with the value given,
        /// always adds callbackGetImage and sets no size, because it builds items inside menus and
        /// context menus.
        /// </summary>
        static XmlElement createMenuButton(XmlElement parent, string id, string label, string tip)
        {
            var button = parent.OwnerDocument.CreateElement("button");
            button.SetAttribute("id", id);
            if (label == null)
            {
                button.SetAttribute("getLabel", "callbackGetLabel");
            }
            else
            {
                button.SetAttribute("label", label);
            }
            button.SetAttribute("screentip", tip);
            button.SetAttribute("onAction", "callbackOnAction");
            button.SetAttribute("getVisible", "callbackGetVisible");
            button.SetAttribute("getEnabled", "callbackGetEnabled");
            button.SetAttribute("getImage", "callbackGetImage");
            parent.AppendChild(button);

            return button;
        }

        /// <summary>
        /// Builds a static menu; the caller adds its items as child buttons.
        /// </summary>
        static XmlElement createMenu(XmlElement parent, string id, string label, string tip)
        {
            var menu = parent.OwnerDocument.CreateElement("menu");
            menu.SetAttribute("id", id);
            if (label == null)
            {
                menu.SetAttribute("getLabel", "callbackGetLabel");
            }
            else
            {
                menu.SetAttribute("label", label);
            }
            menu.SetAttribute("screentip", tip);
            menu.SetAttribute("getVisible", "callbackGetVisible");
            menu.SetAttribute("getEnabled", "callbackGetEnabled");
            menu.SetAttribute("getImage", "callbackGetImage");
            menu.SetAttribute("size", "large");
            parent.AppendChild(menu);

            return menu;
        }

        /// <summary>
        /// Like createMenu, except that a null tip falls back to callbackGetScreentip. No items are
        /// created here; the caller sets getContent to supply them.
        /// </summary>
        static XmlElement createDynamicMenu(XmlElement parent, string id, string label, string tip)
        {
            var menu = parent.OwnerDocument.CreateElement("dynamicMenu");
            menu.SetAttribute("id", id);
            if (label == null)
            {
                menu.SetAttribute("getLabel", "callbackGetLabel");
            }
            else
            {
                menu.SetAttribute("label", label);
            }
            if (tip != null)
            {
                menu.SetAttribute("screentip", tip);
            }
            else
            {
                menu.SetAttribute("getScreentip", "callbackGetScreentip");
            }
            menu.SetAttribute("getVisible", "callbackGetVisible");
            menu.SetAttribute("getEnabled", "callbackGetEnabled");
            menu.SetAttribute("getImage", "callbackGetImage");
            menu.SetAttribute("size", "large");
            parent.AppendChild(menu);

            return menu;
        }

        /// <summary>
        /// A text-only control with just a label and a visibility callback.
        /// </summary>
        static XmlElement createLabel(XmlElement parent, string id, string label)
        {
            var lbl = parent.OwnerDocument.CreateElement("labelControl");
            lbl.SetAttribute("id", id);
            if (label == null)
            {
                lbl.SetAttribute("getLabel", "callbackGetLabel");
            }
            else
            {
                lbl.SetAttribute("label", label);
            }
            lbl.SetAttribute("getVisible", "callbackGetVisible");
            parent.AppendChild(lbl);

            return lbl;
        }

        /// <summary>
        /// Builds a dropDown element. A tip is written only when it is non-empty.
        /// </summary>
        static XmlElement createComboBox(XmlElement parent, string id, string label, string tip)
        {
            var listCtrl = parent.OwnerDocument.CreateElement("dropDown");
            listCtrl.SetAttribute("id", id);
            if (!string.IsNullOrEmpty(tip))
            {
                listCtrl.SetAttribute("screentip", tip);
            }
            listCtrl.SetAttribute("getItemID", "callbackGetListItemId");
            listCtrl.SetAttribute("getItemCount", "callbackGetListCount");
            listCtrl.SetAttribute("getItemLabel", "callbackGetListItemLabel");
            listCtrl.SetAttribute("getSelectedItemIndex", "callbackGetSelected");
            listCtrl.SetAttribute("getEnabled", "callbackGetEnabled");
            listCtrl.SetAttribute("onAction", "callbackOnSelectionChanged");
            // sizeString sets the control's width to that of this sample text rather than to its
            // longest item.
            listCtrl.SetAttribute("sizeString", "WWWWW");
            parent.AppendChild(listCtrl);

            return listCtrl;
        }

        /// <summary>
        /// Builds a fixed item element; a null label switches it to callbackGetLabel.
        /// </summary>
        private static XmlElement createComboBoxItem(XmlElement parent, string id, string label)
        {
            var listItem = parent.OwnerDocument.CreateElement("item");
            listItem.SetAttribute("id", id);
            if (label == null)
            {
                listItem.SetAttribute("getLabel", "callbackGetLabel");
            }
            else
            {
                listItem.SetAttribute("label", label);
            }
            parent.AppendChild(listItem);

            return listItem;
        }

        /// <summary>
        /// Its pressed state comes from callbackGetPressed, so the ribbon shows whatever state the
        /// add-in reports.
        /// </summary>
        private static XmlElement createToggleButton(XmlElement parent, string id, string label, string tip)
        {
            var button = parent.OwnerDocument.CreateElement("toggleButton");
            button.SetAttribute("id", id);
            if (label == null)
            {
                button.SetAttribute("getLabel", "callbackGetLabel");
            }
            else
            {
                button.SetAttribute("label", label);
            }
            button.SetAttribute("screentip", tip);
            // Office calls a toggle button's onAction with the new pressed state as well as the
            // control, so it needs its own callback signature, distinct from callbackOnAction.
            button.SetAttribute("onAction", "callbackOnToggle");
            button.SetAttribute("getVisible", "callbackGetVisible");
            button.SetAttribute("getPressed", "callbackGetPressed");
            button.SetAttribute("getEnabled", "callbackGetEnabled");
            button.SetAttribute("getImage", "callbackGetImage");
            button.SetAttribute("size", "large");
            parent.AppendChild(button);

            return button;
        }

        #endregion Button creation
    }
}
