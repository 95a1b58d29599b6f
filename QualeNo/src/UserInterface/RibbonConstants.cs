/*
 * Holds the string identifiers for the ribbon's tab, groups, buttons, menus, menu items, labels
 * and context menu entries, plus the names of the callbacks ribbon elements use to fetch state and
 * report actions. Most IDs follow a Name.Kind pattern, while the two dynamic prefixes end in a
 * bare period and the context menu names contain no period at all. Because every member is const,
 * each use in the assembly has the value compiled in, so a changed value reaches all C# references
 * on rebuild but not any text elsewhere that spells the same ID.
 */
namespace QualeNo.UserInterface
{
    internal static class RibbonConstants
    {
        // tabs
        public const string MAIN_TAB = "Main.Tab";

        // groups
        public const string ACCOUNT = "Account.Group";
        /// <summary>
        /// The account group and ACCOUNT_BUTTON share their leading word, so the ".Group" and
        /// ".Button" suffixes are the only thing keeping those two IDs distinct.
        /// </summary>
        public const string CREATE_GROUP = "Create.Group";
        public const string CONNECT_GROUP = "Connect.Group";
        public const string SOFTWARE_GROUP = "Software.Group";
        public const string RESULTS_GROUP = "Results.Group";

        // buttons
        public const string LOGIN_BUTTON = "Login.Button";
        public const string CONNECT_BUTTON = "Connect.Button";
        public const string SIMULATED_BUTTON = "Simulated.Button";
        /// <summary>
        /// The combo's ID ends in ".Combo" rather than ".Button", even though it sits under the
        /// buttons heading.
        /// </summary>
        public const string POLLING_COMBO = "Polling.Combo";

        // dropdown menu items for the polling combo box
        public const string LIVE_POLLING_ITEM = "LivePolling.Item";
        public const string SIMULATED_POLLING_ITEM = "SimulatedPolling.Item";

        public const string RECEIVERS_BUTTON = "Receivers.Button";
        public const string DISCONNECT_BUTTON = "Disconnect.Button";
        public const string INSERT_MENU = "Insert.Menu";

        // menu items
        public const string MULTIPLE_CHOICE_BUTTON = "MultipleChoice.Button";
        public const string SHORT_ANSWER_BUTTON = "ShortAnswer.Button";
        public const string WORDCLOUD_BUTTON = "WordCloud.Button";
        public const string NUMERIC_RESPONSE_BUTTON = "NumericResponse.Button";
        public const string HOTSPOT_BUTTON = "HotSpot.Button";
        
        public const string VERTICAL_BUTTON = "VerticalChart.Button";
        public const string RESPONSES_ONLY_BUTTON = "ResponseOnly.Button";        
        public const string TASKPANE_BUTTON = "TaskPane.Button";
        
        public const string ACCOUNT_BUTTON = "Account.Button";

        // buttons
        public const string SETTINGS_BUTTON = "Settings.Button";
        public const string HELP_BUTTON = "Help.Button";
        public const string FEEDBACK_BUTTON = "Feedback.Button";
        public const string ABOUT_BUTTON = "About.Button";
        public const string DEBUG_BUTTON = "Debug.Button";

        // labels
        public const string USER_LABEL = "User.Label";
        public const string SESSION_LABEL = "Session.Label";
        
        // menus
        public const string GRADEBOOK_MENU = "Gradebook.Menu";

        // dynamic buttons IDs
        public const string COURSE_BUTTON = "Course.Button.";
        /// <summary>
        /// With nothing after the final period these are incomplete on their own, so an ID such as
        /// "Session.Button.X" starts with SESSION_BUTTON but never equals it.
        /// </summary>
        public const string SESSION_BUTTON = "Session.Button.";

        // context menu
        public const string CONTEXT_MENU_GROUP = "ContextMenuObjectsGroup";

        public const string CONTEXT_MENU_FREEFORM = "ContextMenuShapeFreeform";
        public const string CONTEXT_MENU_SHAPE = "ContextMenuShape";
        public const string CONTEXT_MENU_PICTURE = "ContextMenuPicture";
        public const string CONTEXT_MENU_SLIDESHOW = "ContextMenuSlideShow";

        /// <summary>
        /// Save and clear IDs come in pairs, one pair each for groups, freeform shapes and plain
        /// shapes; the picture and slide show context menus have no pair here.
        /// </summary>
        public const string SAVE_GROUP_POSITION_MENU = "SaveGroupPosition.MenuItem";
        public const string CLEAR_GROUP_POSITION_MENU = "ClearGroupPosition.MenuItem";

        public const string SAVE_FREEFORM_POSITION_MENU = "SaveFreeformPosition.MenuItem";
        public const string CLEAR_FREEFORM_POSITION_MENU = "ClearFreeformPosition.MenuItem";

        public const string SAVE_SHAPE_POSITION_MENU = "SaveShapePosition.MenuItem";
        public const string CLEAR_SHAPE_POSITION_MENU = "ClearShapePosition.MenuItem";

        // names of the dynamic get callbacks for the ribbon elements
        public const string GET_VISIBLE_CALLBACK = "callbackGetVisible";
        /// <summary>
        /// These name callbacks rather than elements, and every one starts with "callback" followed
        /// by the kind of callback.
        /// </summary>
        public const string GET_ENABLED_CALLBACK = "callbackGetEnabled";
        public const string GET_PRESSED_CALLBACK = "callbackGetPressed";
        public const string GET_SELECTED_CALLBACK = "callbackGetSelected";
        public const string ON_SELECTION_CHANGED = "callbackOnSelectionChanged";

        public const string GET_LIST_COUNT = "callbackGetListCount";
        public const string GET_LIST_ITEM_LABEL = "callbackGetListItemLabel";
        public const string GET_LIST_ITEM_ID = "callbackGetListItemId";

        public const string GET_IMAGE_CALLBACK = "callbackGetImage";
        public const string GET_LABEL_CALLBACK = "callbackGetLabel";
        public const string GET_SCREENTIP_CALLBACK = "callbackGetScreenTip";
        /// <summary>
        /// The two On entries name handlers for user actions, while the Get entries name queries
        /// for an element's current state.
        /// </summary>
        public const string ON_ACTION_CALLBACK = "callbackOnAction";
        public const string ON_TOGGLE_CALLBACK = "callbackOnToggle";
        public const string GET_MENU_CONTENT_CALLBACK = "callbackGetMenuContent";
    }
}
