namespace WebLinkControls {
    
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class Strings {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal Strings() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("WebLinkControls.Strings", typeof(Strings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        public static string ADVANCED {
            get {
                return ResourceManager.GetString("ADVANCED", resourceCulture);
            }
        }
        
        public static string BANNER_BACKGROUND {
            get {
                return ResourceManager.GetString("BANNER_BACKGROUND", resourceCulture);
            }
        }
        
        public static string BCC_PROMPT {
            get {
                return ResourceManager.GetString("BCC_PROMPT", resourceCulture);
            }
        }

        public static string BLANK {
            get {
                return ResourceManager.GetString("BLANK", resourceCulture);
            }
        }
        
        public static string BROWSE_HELP_TARGET {
            get {
                return ResourceManager.GetString("BROWSE_HELP_TARGET", resourceCulture);
            }
        }
        
        public static string CANT_FIND_HANDLER {
            get {
                return ResourceManager.GetString("CANT_FIND_HANDLER", resourceCulture);
            }
        }
        
        public static string CANT_GET_TYPE_FOR_TYPE_NAME_PROMPT_EXCEPTION {
            get {
                return ResourceManager.GetString("CANT_GET_TYPE_FOR_TYPE_NAME_PROMPT_EXCEPTION", resourceCulture);
            }
        }
        
        public static string CANT_MAKE_OBJECT_FOR_PROMPT_EXCEPTION {
            get {
                return ResourceManager.GetString("CANT_MAKE_OBJECT_FOR_PROMPT_EXCEPTION", resourceCulture);
            }
        }
        
        public static string CC_PROMPT {
            get {
                return ResourceManager.GetString("CC_PROMPT", resourceCulture);
            }
        }
        
        public static string CHANGE {
            get {
                return ResourceManager.GetString("CHANGE", resourceCulture);
            }
        }
        
        public static string COLOR {
            get {
                return ResourceManager.GetString("COLOR", resourceCulture);
            }
        }
        
        public static string COLUMN_TYPE_RELEVANCE_RANKING {
            get {
                return ResourceManager.GetString("COLUMN_TYPE_RELEVANCE_RANKING", resourceCulture);
            }
        }
        
        public static string COMMA_SPACE_SEPARATOR {
            get {
                return ResourceManager.GetString("COMMA_SPACE_SEPARATOR", resourceCulture);
            }
        }
        
        public static string CONFIGURE_COLUMN_DISPLAY {
            get {
                return ResourceManager.GetString("CONFIGURE_COLUMN_DISPLAY", resourceCulture);
            }
        }
        
        public static string COPY_LINK {
            get {
                return ResourceManager.GetString("COPY_LINK", resourceCulture);
            }
        }
        
        public static string COULDNT_FIND_TEXT_OR_IMAGE_FORMATTER {
            get {
                return ResourceManager.GetString("COULDNT_FIND_TEXT_OR_IMAGE_FORMATTER", resourceCulture);
            }
        }
        
        public static string CUSTOM_CSS_PROMPT {
            get {
                return ResourceManager.GetString("CUSTOM_CSS_PROMPT", resourceCulture);
            }
        }
        
        public static string CUSTOMIZATION {
            get {
                return ResourceManager.GetString("CUSTOMIZATION", resourceCulture);
            }
        }
        
        public static string DATE_FORMAT {
            get {
                return ResourceManager.GetString("DATE_FORMAT", resourceCulture);
            }
        }
        
        public static string DATE_PICKER {
            get {
                return ResourceManager.GetString("DATE_PICKER", resourceCulture);
            }
        }
        
        public static string DATE_RANGE_AFTER_FORMAT {
            get {
                return ResourceManager.GetString("DATE_RANGE_AFTER_FORMAT", resourceCulture);
            }
        }
        
        public static string DATE_RANGE_BEFORE_FORMAT {
            get {
                return ResourceManager.GetString("DATE_RANGE_BEFORE_FORMAT", resourceCulture);
            }
        }
        
        public static string DATE_RANGE_BETWEEN_FORMAT {
            get {
                return ResourceManager.GetString("DATE_RANGE_BETWEEN_FORMAT", resourceCulture);
            }
        }
        
        public static string DEFAULT_WELCOME_TEXT {
            get {
                return ResourceManager.GetString("DEFAULT_WELCOME_TEXT", resourceCulture);
            }
        }
        
        public static string DEFAULT_WELCOME_TITLE {
            get {
                return ResourceManager.GetString("DEFAULT_WELCOME_TITLE", resourceCulture);
            }
        }
        
        public static string DEMONSTRATION_LICENSE {
            get {
                return ResourceManager.GetString("DEMONSTRATION_LICENSE", resourceCulture);
            }
        }
        
        public static string DESERIALIZATION_ERROR {
            get {
                return ResourceManager.GetString("DESERIALIZATION_ERROR", resourceCulture);
            }
        }
        
        public static string DISPLAY_ANNOTATIONS_PROMPT {
            get {
                return ResourceManager.GetString("DISPLAY_ANNOTATIONS_PROMPT", resourceCulture);
            }
        }
        
        public static string DOCVIEW_HELP_TARGET {
            get {
                return ResourceManager.GetString("DOCVIEW_HELP_TARGET", resourceCulture);
            }
        }
        
        public static string DOWNLOAD_SELECTED {
            get {
                return ResourceManager.GetString("DOWNLOAD_SELECTED", resourceCulture);
            }
        }
        
        public static string EDOC_CONTEXT_HIT_FORMAT {
            get {
                return ResourceManager.GetString("EDOC_CONTEXT_HIT_FORMAT", resourceCulture);
            }
        }
        
        public static string ERR_CONFIGURE_PUBLIC_USER {
            get {
                return ResourceManager.GetString("ERR_CONFIGURE_PUBLIC_USER", resourceCulture);
            }
        }
        
        public static string ERR_LOGIN_INVALID_OBJECT_NAME {
            get {
                return ResourceManager.GetString("ERR_LOGIN_INVALID_OBJECT_NAME", resourceCulture);
            }
        }
        
        public static string ERROR_EMAIL_TOO_LARGE {
            get {
                return ResourceManager.GetString("ERROR_EMAIL_TOO_LARGE", resourceCulture);
            }
        }
        
        public static string ERROR_IMAGE_ACCESS {
            get {
                return ResourceManager.GetString("ERROR_IMAGE_ACCESS", resourceCulture);
            }
        }
        
        public static string ERROR_IMAGE_MISC {
            get {
                return ResourceManager.GetString("ERROR_IMAGE_MISC", resourceCulture);
            }
        }
        
        public static string ERROR_NOT_AN_EMAIL {
            get {
                return ResourceManager.GetString("ERROR_NOT_AN_EMAIL", resourceCulture);
            }
        }
        
        public static string ERROR_RETRIEVING_REPOSITORY_INFO {
            get {
                return ResourceManager.GetString("ERROR_RETRIEVING_REPOSITORY_INFO", resourceCulture);
            }
        }
        
        public static string ERROR_THUMBNAIL {
            get {
                return ResourceManager.GetString("ERROR_THUMBNAIL", resourceCulture);
            }
        }
        
        public static string FIT_HEIGHT {
            get {
                return ResourceManager.GetString("FIT_HEIGHT", resourceCulture);
            }
        }
        
        public static string FIT_WIDTH {
            get {
                return ResourceManager.GetString("FIT_WIDTH", resourceCulture);
            }
        }
        
        public static string FIT_WINDOW {
            get {
                return ResourceManager.GetString("FIT_WINDOW", resourceCulture);
            }
        }
        
        public static string FOLDER_FEED {
            get {
                return ResourceManager.GetString("FOLDER_FEED", resourceCulture);
            }
        }
        
        public static string FOLDER_PATH {
            get {
                return ResourceManager.GetString("FOLDER_PATH", resourceCulture);
            }
        }
        
        public static string GO_TO {
            get {
                return ResourceManager.GetString("GO_TO", resourceCulture);
            }
        }
        
        public static string GRAYSCALE_INVERT {
            get {
                return ResourceManager.GetString("GRAYSCALE_INVERT", resourceCulture);
            }
        }
        
        public static string GRAYSCALE_RECTANGLE {
            get {
                return ResourceManager.GetString("GRAYSCALE_RECTANGLE", resourceCulture);
            }
        }
        
        public static string GRAYSCALE_SHADED {
            get {
                return ResourceManager.GetString("GRAYSCALE_SHADED", resourceCulture);
            }
        }
        
        public static string GROUP_NUMBER {
            get {
                return ResourceManager.GetString("GROUP_NUMBER", resourceCulture);
            }
        }
        
        public static string HELP_TARGET_BROWSE {
            get {
                return ResourceManager.GetString("HELP_TARGET_BROWSE", resourceCulture);
            }
        }
        
        public static string HELP_TARGET_CUSTOMSEARCH {
            get {
                return ResourceManager.GetString("HELP_TARGET_CUSTOMSEARCH", resourceCulture);
            }
        }
        
        public static string HELP_TARGET_DOCVIEW {
            get {
                return ResourceManager.GetString("HELP_TARGET_DOCVIEW", resourceCulture);
            }
        }
        
        public static string HELP_TARGET_MOBILEDOCVIEW {
            get {
                return ResourceManager.GetString("HELP_TARGET_MOBILEDOCVIEW", resourceCulture);
            }
        }
        
        public static string HELP_TARGET_MYWEBLINK {
            get {
                return ResourceManager.GetString("HELP_TARGET_MYWEBLINK", resourceCulture);
            }
        }
        
        public static string HELP_TARGET_SEARCH {
            get {
                return ResourceManager.GetString("HELP_TARGET_SEARCH", resourceCulture);
            }
        }
        
        public static string HELP_TARGET_WELCOME {
            get {
                return ResourceManager.GetString("HELP_TARGET_WELCOME", resourceCulture);
            }
        }
        
        public static string HIDE_CONTEXT_HITS {
            get {
                return ResourceManager.GetString("HIDE_CONTEXT_HITS", resourceCulture);
            }
        }
        
        public static string INDEX_COOKIE_WARNING {
            get {
                return ResourceManager.GetString("INDEX_COOKIE_WARNING", resourceCulture);
            }
        }
        
        public static string INFORMATIONAL_TAG {
            get {
                return ResourceManager.GetString("INFORMATIONAL_TAG", resourceCulture);
            }
        }
        
        public static string INVALID_CONNECTION {
            get {
                return ResourceManager.GetString("INVALID_CONNECTION", resourceCulture);
            }
        }
        
        public static string LEFT_PANE_BACKGROUND {
            get {
                return ResourceManager.GetString("LEFT_PANE_BACKGROUND", resourceCulture);
            }
        }
        
        public static string LICENSE_EXPIRES_PROMPT {
            get {
                return ResourceManager.GetString("LICENSE_EXPIRES_PROMPT", resourceCulture);
            }
        }
        
        public static string LINK_NUMBER_PROMPT {
            get {
                return ResourceManager.GetString("LINK_NUMBER_PROMPT", resourceCulture);
            }
        }
        
        public static string LOCAL_HELP_PATH {
            get {
                return ResourceManager.GetString("LOCAL_HELP_PATH", resourceCulture);
            }
        }
        
        public static string LOG_IN_TO_FORMATTER {
            get {
                return ResourceManager.GetString("LOG_IN_TO_FORMATTER", resourceCulture);
            }
        }
        
        public static string LOGIN_BACKGROUND {
            get {
                return ResourceManager.GetString("LOGIN_BACKGROUND", resourceCulture);
            }
        }
        
        public static string LOGON_AS_DIFFERENT_USER {
            get {
                return ResourceManager.GetString("LOGON_AS_DIFFERENT_USER", resourceCulture);
            }
        }
        
        public static string MAIN_LOGO {
            get {
                return ResourceManager.GetString("MAIN_LOGO", resourceCulture);
            }
        }
        
        public static string MULTIPLE_ENTRIES {
            get {
                return ResourceManager.GetString("MULTIPLE_ENTRIES", resourceCulture);
            }
        }
        
        public static string MYWEBLINK_HELP_TARGET {
            get {
                return ResourceManager.GetString("MYWEBLINK_HELP_TARGET", resourceCulture);
            }
        }
        
        public static string NO_ENTRY_SELECTED {
            get {
                return ResourceManager.GetString("NO_ENTRY_SELECTED", resourceCulture);
            }
        }
        
        public static string NO_ITEMS_CONTEXT_MENU {
            get {
                return ResourceManager.GetString("NO_ITEMS_CONTEXT_MENU", resourceCulture);
            }
        }
        
        public static string NO_PAGE_ANNOTATIONS {
            get {
                return ResourceManager.GetString("NO_PAGE_ANNOTATIONS", resourceCulture);
            }
        }
        
        public static string NO_PREVIEW {
            get {
                return ResourceManager.GetString("NO_PREVIEW", resourceCulture);
            }
        }
        
        public static string OFF {
            get {
                return ResourceManager.GetString("OFF", resourceCulture);
            }
        }
        
        public static string ON {
            get {
                return ResourceManager.GetString("ON", resourceCulture);
            }
        }
        
        public static string PREVIEW {
            get {
                return ResourceManager.GetString("PREVIEW", resourceCulture);
            }
        }
        
        public static string PUBLIC_PORTAL_UNSUPPORTED {
            get {
                return ResourceManager.GetString("PUBLIC_PORTAL_UNSUPPORTED", resourceCulture);
            }
        }
        
        public static string READ_DOC_SHORTCUTS {
            get {
                return ResourceManager.GetString("READ_DOC_SHORTCUTS", resourceCulture);
            }
        }
        
        public static string REMOTE_HELP_PATH {
            get {
                return ResourceManager.GetString("REMOTE_HELP_PATH", resourceCulture);
            }
        }
        
        public static string RESET_ZOOM {
            get {
                return ResourceManager.GetString("RESET_ZOOM", resourceCulture);
            }
        }
        
        public static string RETURN_TO_FOLDER {
            get {
                return ResourceManager.GetString("RETURN_TO_FOLDER", resourceCulture);
            }
        }
        
        public static string SEARCH_BAR_PROMPT {
            get {
                return ResourceManager.GetString("SEARCH_BAR_PROMPT", resourceCulture);
            }
        }
        
        public static string SEARCH_FEED {
            get {
                return ResourceManager.GetString("SEARCH_FEED", resourceCulture);
            }
        }
        
        public static string SEARCH_HELP_TARGET {
            get {
                return ResourceManager.GetString("SEARCH_HELP_TARGET", resourceCulture);
            }
        }
        
        public static string SEARCH_IN_DOCUMENT {
            get {
                return ResourceManager.GetString("SEARCH_IN_DOCUMENT", resourceCulture);
            }
        }
        
        public static string SECURITY_TAG {
            get {
                return ResourceManager.GetString("SECURITY_TAG", resourceCulture);
            }
        }
        
        public static string SHARE_LINK {
            get {
                return ResourceManager.GetString("SHARE_LINK", resourceCulture);
            }
        }
        
        public static string SHOW_CONTEXT_HITS {
            get {
                return ResourceManager.GetString("SHOW_CONTEXT_HITS", resourceCulture);
            }
        }
        
        public static string SORT_BY {
            get {
                return ResourceManager.GetString("SORT_BY", resourceCulture);
            }
        }
        
        public static string STR_ABOUT {
            get {
                return ResourceManager.GetString("STR_ABOUT", resourceCulture);
            }
        }

        public static string STR_ABOUT_TITLE {
            get {
                return ResourceManager.GetString("STR_ABOUT_TITLE", resourceCulture);
            }
        }

        public static string STR_ACCESS_IS_DENIED {
            get {
                return ResourceManager.GetString("STR_ACCESS_IS_DENIED", resourceCulture);
            }
        }
        
        public static string STR_ACCESS_IS_DENIED_CLOUD {
            get {
                return ResourceManager.GetString("STR_ACCESS_IS_DENIED_CLOUD", resourceCulture);
            }
        }
        
        public static string STR_ACCESSION {
            get {
                return ResourceManager.GetString("STR_ACCESSION", resourceCulture);
            }
        }
        
        public static string STR_ACCOUNT_LOCKED_EXCEPTION_MSG {
            get {
                return ResourceManager.GetString("STR_ACCOUNT_LOCKED_EXCEPTION_MSG", resourceCulture);
            }
        }
        
        public static string STR_ADD {
            get {
                return ResourceManager.GetString("STR_ADD", resourceCulture);
            }
        }
        
        public static string STR_ADD_COLUMN {
            get {
                return ResourceManager.GetString("STR_ADD_COLUMN", resourceCulture);
            }
        }
        
        public static string STR_ADMIN_SAVE {
            get {
                return ResourceManager.GetString("STR_ADMIN_SAVE", resourceCulture);
            }
        }
        
        public static string STR_ADMINISTRATION {
            get {
                return ResourceManager.GetString("STR_ADMINISTRATION", resourceCulture);
            }
        }
        
        public static string STR_ADVANCED_SEARCH {
            get {
                return ResourceManager.GetString("STR_ADVANCED_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_ADVANCED_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_ADVANCED_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_ADVANCED_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_ADVANCED_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_ADVANCED_TEXT_SEARCH {
            get {
                return ResourceManager.GetString("STR_ADVANCED_TEXT_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_ALL {
            get {
                return ResourceManager.GetString("STR_ALL", resourceCulture);
            }
        }
        
        public static string STR_ALLOWED_REPO_EXCEEDED {
            get {
                return ResourceManager.GetString("STR_ALLOWED_REPO_EXCEEDED", resourceCulture);
            }
        }
        
        public static string STR_ALLOWED_SECURITY_PROF_EXCEEDED {
            get {
                return ResourceManager.GetString("STR_ALLOWED_SECURITY_PROF_EXCEEDED", resourceCulture);
            }
        }
        
        public static string STR_ALREADY_CUTOFF {
            get {
                return ResourceManager.GetString("STR_ALREADY_CUTOFF", resourceCulture);
            }
        }
        
        public static string STR_AND {
            get {
                return ResourceManager.GetString("STR_AND", resourceCulture);
            }
        }
        
        public static string STR_ANNOTATIONS {
            get {
                return ResourceManager.GetString("STR_ANNOTATIONS", resourceCulture);
            }
        }
        
        public static string STR_APPLY {
            get {
                return ResourceManager.GetString("STR_APPLY", resourceCulture);
            }
        }
        
        public static string STR_APPLY_TO_ALL {
            get {
                return ResourceManager.GetString("STR_APPLY_TO_ALL", resourceCulture);
            }
        }
        
        public static string STR_APRIL {
            get {
                return ResourceManager.GetString("STR_APRIL", resourceCulture);
            }
        }
        
        public static string STR_ATTACHMENT {
            get {
                return ResourceManager.GetString("STR_ATTACHMENT", resourceCulture);
            }
        }
        
        public static string STR_AUDIO_AND_VIDEO_OPTIONS {
            get {
                return ResourceManager.GetString("STR_AUDIO_AND_VIDEO_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_AUGUST {
            get {
                return ResourceManager.GetString("STR_AUGUST", resourceCulture);
            }
        }
        
        public static string STR_AUTOVER_CHILDREN {
            get {
                return ResourceManager.GetString("STR_AUTOVER_CHILDREN", resourceCulture);
            }
        }
        
        public static string STR_AVAILABLE {
            get {
                return ResourceManager.GetString("STR_AVAILABLE", resourceCulture);
            }
        }
        
        public static string STR_BACK_TO_BROWSE_VIEW {
            get {
                return ResourceManager.GetString("STR_BACK_TO_BROWSE_VIEW", resourceCulture);
            }
        }
        
        public static string STR_BACK_TO_DOCUMENT {
            get {
                return ResourceManager.GetString("STR_BACK_TO_DOCUMENT", resourceCulture);
            }
        }
        
        public static string STR_BACK_TO_PREVIOUS_PAGE {
            get {
                return ResourceManager.GetString("STR_BACK_TO_PREVIOUS_PAGE", resourceCulture);
            }
        }
        
        public static string STR_BACK_TO_SEARCH_VIEW {
            get {
                return ResourceManager.GetString("STR_BACK_TO_SEARCH_VIEW", resourceCulture);
            }
        }
        
        public static string STR_BACK_TO_WEBLINK {
            get {
                return ResourceManager.GetString("STR_BACK_TO_WEBLINK", resourceCulture);
            }
        }
        
        public static string STR_BAD_LICENSE {
            get {
                return ResourceManager.GetString("STR_BAD_LICENSE", resourceCulture);
            }
        }
        
        public static string STR_BAD_LOGIN {
            get {
                return ResourceManager.GetString("STR_BAD_LOGIN", resourceCulture);
            }
        }
        
        public static string STR_BAD_LOGIN_DOMAIN {
            get {
                return ResourceManager.GetString("STR_BAD_LOGIN_DOMAIN", resourceCulture);
            }
        }
        
        public static string STR_BAD_PASSWORD {
            get {
                return ResourceManager.GetString("STR_BAD_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_BASIC {
            get {
                return ResourceManager.GetString("STR_BASIC", resourceCulture);
            }
        }
        
        public static string STR_BASIC_TEXT_SEARCH {
            get {
                return ResourceManager.GetString("STR_BASIC_TEXT_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_BITMAP {
            get {
                return ResourceManager.GetString("STR_BITMAP", resourceCulture);
            }
        }
        
        public static string STR_BLACK_AND_WHITE {
            get {
                return ResourceManager.GetString("STR_BLACK_AND_WHITE", resourceCulture);
            }
        }
        
        public static string STR_BLACKOUT {
            get {
                return ResourceManager.GetString("STR_BLACKOUT", resourceCulture);
            }
        }
        
        public static string STR_BOOKMARKS_NOT_CONFIGURED {
            get {
                return ResourceManager.GetString("STR_BOOKMARKS_NOT_CONFIGURED", resourceCulture);
            }
        }
        
        public static string STR_BROWSE {
            get {
                return ResourceManager.GetString("STR_BROWSE", resourceCulture);
            }
        }
        
        public static string STR_BROWSE_OPTIONS {
            get {
                return ResourceManager.GetString("STR_BROWSE_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_BROWSER_NOT_SUPPORTED {
            get {
                return ResourceManager.GetString("STR_BROWSER_NOT_SUPPORTED", resourceCulture);
            }
        }
        
        public static string STR_BROWSER_NOT_SUPPORTED_TITLE {
            get {
                return ResourceManager.GetString("STR_BROWSER_NOT_SUPPORTED_TITLE", resourceCulture);
            }
        }
        
        public static string STR_BROWSER_UPDATE_MESSAGE {
            get {
                return ResourceManager.GetString("STR_BROWSER_UPDATE_MESSAGE", resourceCulture);
            }
        }
        
        public static string STR_CALENDAR_PAGE_TITLE {
            get {
                return ResourceManager.GetString("STR_CALENDAR_PAGE_TITLE", resourceCulture);
            }
        }
        
        public static string STR_CALLOUT {
            get {
                return ResourceManager.GetString("STR_CALLOUT", resourceCulture);
            }
        }
        
        public static string STR_CANCEL {
            get {
                return ResourceManager.GetString("STR_CANCEL", resourceCulture);
            }
        }
        
        public static string STR_CAPTCHA_FAIL {
            get {
                return ResourceManager.GetString("STR_CAPTCHA_FAIL", resourceCulture);
            }
        }
        
        public static string STR_CAPTCHA_PROMPT {
            get {
                return ResourceManager.GetString("STR_CAPTCHA_PROMPT", resourceCulture);
            }
        }
        
        public static string STR_CENTIMETER {
            get {
                return ResourceManager.GetString("STR_CENTIMETER", resourceCulture);
            }
        }
        
        public static string STR_CHANGE_CURRENT_PASSWORD {
            get {
                return ResourceManager.GetString("STR_CHANGE_CURRENT_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_CHANGE_PASSWORD {
            get {
                return ResourceManager.GetString("STR_CHANGE_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_CHANGED_PASSWORD {
            get {
                return ResourceManager.GetString("STR_CHANGED_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_CHARACTERS_OF {
            get {
                return ResourceManager.GetString("STR_CHARACTERS_OF", resourceCulture);
            }
        }
        
        public static string STR_CHECKED_OUT_BY_NAME {
            get {
                return ResourceManager.GetString("STR_CHECKED_OUT_BY_NAME", resourceCulture);
            }
        }
        
        public static string STR_CHOOSE_COLUMNS {
            get {
                return ResourceManager.GetString("STR_CHOOSE_COLUMNS", resourceCulture);
            }
        }
        
        public static string STR_CHOOSE_DATE_FORMAT {
            get {
                return ResourceManager.GetString("STR_CHOOSE_DATE_FORMAT", resourceCulture);
            }
        }
        
        public static string STR_CHOOSE_FIELD {
            get {
                return ResourceManager.GetString("STR_CHOOSE_FIELD", resourceCulture);
            }
        }
        
        public static string STR_CHOOSE_REPOSITORY_LIST {
            get {
                return ResourceManager.GetString("STR_CHOOSE_REPOSITORY_LIST", resourceCulture);
            }
        }
        
        public static string STR_CLASSLVL_NAME {
            get {
                return ResourceManager.GetString("STR_CLASSLVL_NAME", resourceCulture);
            }
        }
        
        public static string STR_CLOSE {
            get {
                return ResourceManager.GetString("STR_CLOSE", resourceCulture);
            }
        }
        
        public static string STR_CLOSED {
            get {
                return ResourceManager.GetString("STR_CLOSED", resourceCulture);
            }
        }
        
        public static string STR_COLLAPSE {
            get {
                return ResourceManager.GetString("STR_COLLAPSE", resourceCulture);
            }
        }
        
        public static string STR_COLUMN_PICKER {
            get {
                return ResourceManager.GetString("STR_COLUMN_PICKER", resourceCulture);
            }
        }
        
        public static string STR_COLUMN_TYPE_CREATEDATE {
            get {
                return ResourceManager.GetString("STR_COLUMN_TYPE_CREATEDATE", resourceCulture);
            }
        }
        
        public static string STR_COLUMN_TYPE_ELEC_SIZE {
            get {
                return ResourceManager.GetString("STR_COLUMN_TYPE_ELEC_SIZE", resourceCulture);
            }
        }
        
        public static string STR_COLUMN_TYPE_LASTDATE {
            get {
                return ResourceManager.GetString("STR_COLUMN_TYPE_LASTDATE", resourceCulture);
            }
        }
        
        public static string STR_COLUMN_TYPE_NUMPAGES {
            get {
                return ResourceManager.GetString("STR_COLUMN_TYPE_NUMPAGES", resourceCulture);
            }
        }
        
        public static string STR_COLUMN_TYPE_TEMPLATENAME {
            get {
                return ResourceManager.GetString("STR_COLUMN_TYPE_TEMPLATENAME", resourceCulture);
            }
        }
        
        public static string STR_COLUMNS_SELECTED {
            get {
                return ResourceManager.GetString("STR_COLUMNS_SELECTED", resourceCulture);
            }
        }
        
        public static string STR_COMBINE_MULTIPLE {
            get {
                return ResourceManager.GetString("STR_COMBINE_MULTIPLE", resourceCulture);
            }
        }
        
        public static string STR_COMMENT {
            get {
                return ResourceManager.GetString("STR_COMMENT", resourceCulture);
            }
        }
        
        public static string STR_COMMON_COLUMNS {
            get {
                return ResourceManager.GetString("STR_COMMON_COLUMNS", resourceCulture);
            }
        }
        
        public static string STR_CONFIRM_PAGE_TRUNC_1 {
            get {
                return ResourceManager.GetString("STR_CONFIRM_PAGE_TRUNC_1", resourceCulture);
            }
        }
        
        public static string STR_CONFIRM_PAGE_TRUNC_2 {
            get {
                return ResourceManager.GetString("STR_CONFIRM_PAGE_TRUNC_2", resourceCulture);
            }
        }
        
        public static string STR_CONFIRM_PASSWORD {
            get {
                return ResourceManager.GetString("STR_CONFIRM_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_CONNECTION {
            get {
                return ResourceManager.GetString("STR_CONNECTION", resourceCulture);
            }
        }
        
        public static string STR_CONNECTION_INFORMATION {
            get {
                return ResourceManager.GetString("STR_CONNECTION_INFORMATION", resourceCulture);
            }
        }
        
        public static string STR_CONTENTS {
            get {
                return ResourceManager.GetString("STR_CONTENTS", resourceCulture);
            }
        }
        
        public static string STR_CONTEXT_LIST_SIZE {
            get {
                return ResourceManager.GetString("STR_CONTEXT_LIST_SIZE", resourceCulture);
            }
        }
        
        public static string STR_CONTEXT_PREFIX_1 {
            get {
                return ResourceManager.GetString("STR_CONTEXT_PREFIX_1", resourceCulture);
            }
        }
        
        public static string STR_CONTEXT_PREFIX_2 {
            get {
                return ResourceManager.GetString("STR_CONTEXT_PREFIX_2", resourceCulture);
            }
        }
        
        public static string STR_COPYRIGHT {
            get {
                return ResourceManager.GetString("STR_COPYRIGHT", resourceCulture);
            }
        }
        
        public static string STR_COPYRIGHT_TORRIVEL {
            get {
                return ResourceManager.GetString("STR_COPYRIGHT_TORRIVEL", resourceCulture);
            }
        }
        
        public static string STR_COPYRIGHT_SHORT {
            get {
                return ResourceManager.GetString("STR_COPYRIGHT_SHORT", resourceCulture);
            }
        }
        
        public static string STR_CREATE_DATE_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_CREATE_DATE_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_CREATED {
            get {
                return ResourceManager.GetString("STR_CREATED", resourceCulture);
            }
        }
        
        public static string STR_CREATION_DATE {
            get {
                return ResourceManager.GetString("STR_CREATION_DATE", resourceCulture);
            }
        }
        
        public static string STR_CREATION_DATE_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_CREATION_DATE_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_CREATION_DATE_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_CREATION_DATE_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_CREATION_DATE_TITLE {
            get {
                return ResourceManager.GetString("STR_CREATION_DATE_TITLE", resourceCulture);
            }
        }
        
        public static string STR_CREATOR {
            get {
                return ResourceManager.GetString("STR_CREATOR", resourceCulture);
            }
        }
        
        public static string STR_CREATOR_NAME {
            get {
                return ResourceManager.GetString("STR_CREATOR_NAME", resourceCulture);
            }
        }
        
        public static string STR_CRITERIA {
            get {
                return ResourceManager.GetString("STR_CRITERIA", resourceCulture);
            }
        }
        
        public static string STR_CRITICAL {
            get {
                return ResourceManager.GetString("STR_CRITICAL", resourceCulture);
            }
        }
        
        public static string STR_CURRENT_FOLDER {
            get {
                return ResourceManager.GetString("STR_CURRENT_FOLDER", resourceCulture);
            }
        }
        
        public static string STR_CURRENT_LOCATION {
            get {
                return ResourceManager.GetString("STR_CURRENT_LOCATION", resourceCulture);
            }
        }
        
        public static string STR_CURRENT_LOCATION_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_CURRENT_LOCATION_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_CURRENT_LOCATION_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_CURRENT_LOCATION_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_CURRENT_PASSWORD {
            get {
                return ResourceManager.GetString("STR_CURRENT_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_CUSTOM_SEARCH_QUERY_ERROR {
            get {
                return ResourceManager.GetString("STR_CUSTOM_SEARCH_QUERY_ERROR", resourceCulture);
            }
        }
        
        public static string STR_CUSTOMIZE_SEARCH {
            get {
                return ResourceManager.GetString("STR_CUSTOMIZE_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF {
            get {
                return ResourceManager.GetString("STR_CUTOFF", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF_CYCLE {
            get {
                return ResourceManager.GetString("STR_CUTOFF_CYCLE", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF_DATE {
            get {
                return ResourceManager.GetString("STR_CUTOFF_DATE", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF_ELIGIBILITY {
            get {
                return ResourceManager.GetString("STR_CUTOFF_ELIGIBILITY", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF_INSTRUCTION {
            get {
                return ResourceManager.GetString("STR_CUTOFF_INSTRUCTION", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_CUTOFF_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_CUTOFF_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_CUTOFF_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_CUTOFF_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DATE {
            get {
                return ResourceManager.GetString("STR_DATE", resourceCulture);
            }
        }
        
        public static string STR_DATE_CREATED {
            get {
                return ResourceManager.GetString("STR_DATE_CREATED", resourceCulture);
            }
        }
        
        public static string STR_DATE_MODIFIED {
            get {
                return ResourceManager.GetString("STR_DATE_MODIFIED", resourceCulture);
            }
        }
        
        public static string STR_DATE_RANGE {
            get {
                return ResourceManager.GetString("STR_DATE_RANGE", resourceCulture);
            }
        }
        
        public static string STR_DBID {
            get {
                return ResourceManager.GetString("STR_DBID", resourceCulture);
            }
        }
        
        public static string STR_DEBUG {
            get {
                return ResourceManager.GetString("STR_DEBUG", resourceCulture);
            }
        }
        
        public static string STR_DECEMBER {
            get {
                return ResourceManager.GetString("STR_DECEMBER", resourceCulture);
            }
        }
        
        public static string STR_DEFAULT {
            get {
                return ResourceManager.GetString("STR_DEFAULT", resourceCulture);
            }
        }
        
        public static string STR_DEFAULT_SCALE {
            get {
                return ResourceManager.GetString("STR_DEFAULT_SCALE", resourceCulture);
            }
        }
        
        public static string STR_DEFAULT_SETTINGS {
            get {
                return ResourceManager.GetString("STR_DEFAULT_SETTINGS", resourceCulture);
            }
        }
        
        public static string STR_DEFAULT_TEST_EMAIL_BODY {
            get {
                return ResourceManager.GetString("STR_DEFAULT_TEST_EMAIL_BODY", resourceCulture);
            }
        }
        
        public static string STR_DEFAULT_TEST_EMAIL_REPLY_NAME {
            get {
                return ResourceManager.GetString("STR_DEFAULT_TEST_EMAIL_REPLY_NAME", resourceCulture);
            }
        }
        
        public static string STR_DEFAULT_TEST_EMAIL_TITLE {
            get {
                return ResourceManager.GetString("STR_DEFAULT_TEST_EMAIL_TITLE", resourceCulture);
            }
        }
        
        public static string STR_DEMO_MACHINE_LIMIT {
            get {
                return ResourceManager.GetString("STR_DEMO_MACHINE_LIMIT", resourceCulture);
            }
        }
        
        public static string STR_DEMO_TIME_LIMIT {
            get {
                return ResourceManager.GetString("STR_DEMO_TIME_LIMIT", resourceCulture);
            }
        }
        
        public static string STR_DEMO_USER_LIMIT {
            get {
                return ResourceManager.GetString("STR_DEMO_USER_LIMIT", resourceCulture);
            }
        }
        
        public static string STR_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DESELECT_ALL {
            get {
                return ResourceManager.GetString("STR_DESELECT_ALL", resourceCulture);
            }
        }
        
        public static string STR_DESTROY {
            get {
                return ResourceManager.GetString("STR_DESTROY", resourceCulture);
            }
        }
        
        public static string STR_DIM_SEPARATOR {
            get {
                return ResourceManager.GetString("STR_DIM_SEPARATOR", resourceCulture);
            }
        }
        
        public static string STR_DIR_ATTRIBUTE {
            get {
                return ResourceManager.GetString("STR_DIR_ATTRIBUTE", resourceCulture);
            }
        }
        
        public static string STR_DISPLAY_NAME {
            get {
                return ResourceManager.GetString("STR_DISPLAY_NAME", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_ACTION {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_ACTION", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_AUTHORITY {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_AUTHORITY", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_AUTHORITY_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_AUTHORITY_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_AUTHORITY_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_AUTHORITY_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_AUTHORITY_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_AUTHORITY_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_ELIGIBILITY {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_ELIGIBILITY", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_ELIGIBILITY_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_ELIGIBILITY_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_ELIGIBILITY_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_ELIGIBILITY_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_ELIGIBILITY_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_ELIGIBILITY_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_TYPE {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_TYPE", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_TYPE_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_TYPE_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_TYPE_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_TYPE_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_DISPOSITION_TYPE_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DISPOSITION_TYPE_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DOC_BROWSER_SIZE {
            get {
                return ResourceManager.GetString("STR_DOC_BROWSER_SIZE", resourceCulture);
            }
        }
        
        public static string STR_DOC_NO_PAGES {
            get {
                return ResourceManager.GetString("STR_DOC_NO_PAGES", resourceCulture);
            }
        }
        
        public static string STR_DOC_SIG_COUNT {
            get {
                return ResourceManager.GetString("STR_DOC_SIG_COUNT", resourceCulture);
            }
        }
        
        public static string STR_DOC_VIEW_KEY_RESET_TO_PAGE {
            get {
                return ResourceManager.GetString("STR_DOC_VIEW_KEY_RESET_TO_PAGE", resourceCulture);
            }
        }
        
        public static string STR_DOC_VIEW_KEY_TOGGLE_ANN {
            get {
                return ResourceManager.GetString("STR_DOC_VIEW_KEY_TOGGLE_ANN", resourceCulture);
            }
        }
        
        public static string STR_DOC_VIEW_KEY_TOGGLE_FULL_SCREEN {
            get {
                return ResourceManager.GetString("STR_DOC_VIEW_KEY_TOGGLE_FULL_SCREEN", resourceCulture);
            }
        }
        
        public static string STR_DOC_VIEW_KEY_TOGGLE_TEXT {
            get {
                return ResourceManager.GetString("STR_DOC_VIEW_KEY_TOGGLE_TEXT", resourceCulture);
            }
        }
        
        public static string STR_DOC_VIEW_KEY_ZOOMIN {
            get {
                return ResourceManager.GetString("STR_DOC_VIEW_KEY_ZOOMIN", resourceCulture);
            }
        }
        
        public static string STR_DOC_VIEW_KEY_ZOOMOUT {
            get {
                return ResourceManager.GetString("STR_DOC_VIEW_KEY_ZOOMOUT", resourceCulture);
            }
        }
        
        public static string STR_DOCLINK {
            get {
                return ResourceManager.GetString("STR_DOCLINK", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT {
            get {
                return ResourceManager.GetString("STR_DOCUMENT", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_FOLDERNAME {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_FOLDERNAME", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_FOLDERNAME_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_FOLDERNAME_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_FOLDERNAME_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_FOLDERNAME_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_IMAGE {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_IMAGE", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_NO_PAGES {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_NO_PAGES", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_NO_VOLUME_READ_RIGHTS {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_NO_VOLUME_READ_RIGHTS", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_NO_VOLUME_READ_RIGHTS_FORMATTER {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_NO_VOLUME_READ_RIGHTS_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_VIEW {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_VIEW", resourceCulture);
            }
        }
        
        public static string STR_DOCUMENT_VIEW_PREFERENCES {
            get {
                return ResourceManager.GetString("STR_DOCUMENT_VIEW_PREFERENCES", resourceCulture);
            }
        }
        
        public static string STR_DOWNLOAD {
            get {
                return ResourceManager.GetString("STR_DOWNLOAD", resourceCulture);
            }
        }
        
        public static string STR_DOWNLOAD_EDOC {
            get {
                return ResourceManager.GetString("STR_DOWNLOAD_EDOC", resourceCulture);
            }
        }
        
        public static string STR_DOWNLOAD_PAGES_X_THROUGH_Y_1 {
            get {
                return ResourceManager.GetString("STR_DOWNLOAD_PAGES_X_THROUGH_Y_1", resourceCulture);
            }
        }
        
        public static string STR_DOWNLOAD_PAGES_X_THROUGH_Y_2 {
            get {
                return ResourceManager.GetString("STR_DOWNLOAD_PAGES_X_THROUGH_Y_2", resourceCulture);
            }
        }
        
        public static string STR_DOWNLOAD_PDF {
            get {
                return ResourceManager.GetString("STR_DOWNLOAD_PDF", resourceCulture);
            }
        }
        
        public static string STR_DOWNLOAD_PRINT {
            get {
                return ResourceManager.GetString("STR_DOWNLOAD_PRINT", resourceCulture);
            }
        }
        
        public static string STR_DUE_FOR_CUTOFF {
            get {
                return ResourceManager.GetString("STR_DUE_FOR_CUTOFF", resourceCulture);
            }
        }
        
        public static string STR_DUPLICATE_VDIR_ERROR {
            get {
                return ResourceManager.GetString("STR_DUPLICATE_VDIR_ERROR", resourceCulture);
            }
        }
        
        public static string STR_EDOC_EXPORT_PERMISSION_DENIED {
            get {
                return ResourceManager.GetString("STR_EDOC_EXPORT_PERMISSION_DENIED", resourceCulture);
            }
        }
        
        public static string STR_EDOC_EXPORT_PERMISSION_DENIED_FORMATTER {
            get {
                return ResourceManager.GetString("STR_EDOC_EXPORT_PERMISSION_DENIED_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_EDOC_LASTMODIFIED {
            get {
                return ResourceManager.GetString("STR_EDOC_LASTMODIFIED", resourceCulture);
            }
        }
        
        public static string STR_EDOC_LINK_TEXT {
            get {
                return ResourceManager.GetString("STR_EDOC_LINK_TEXT", resourceCulture);
            }
        }
        
        public static string STR_ELEC_SIZE {
            get {
                return ResourceManager.GetString("STR_ELEC_SIZE", resourceCulture);
            }
        }
        
        public static string STR_ELECTRONIC_DOCUMENTS {
            get {
                return ResourceManager.GetString("STR_ELECTRONIC_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string STR_ELECTRONIC_DOCUMENTS_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_ELECTRONIC_DOCUMENTS_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_ELECTRONIC_DOCUMENTS_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_ELECTRONIC_DOCUMENTS_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_EMAIL {
            get {
                return ResourceManager.GetString("STR_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_EMPTY {
            get {
                return ResourceManager.GetString("STR_EMAIL_EMPTY", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_FAIL_MSG_FORMATTER {
            get {
                return ResourceManager.GetString("STR_EMAIL_FAIL_MSG_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_LIMIT {
            get {
                return ResourceManager.GetString("STR_EMAIL_LIMIT", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_NOT_VERIFIED {
            get {
                return ResourceManager.GetString("STR_EMAIL_NOT_VERIFIED", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_PAGE_TITLE {
            get {
                return ResourceManager.GetString("STR_EMAIL_PAGE_TITLE", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_SENT_MESSAGE_FORMATTER {
            get {
                return ResourceManager.GetString("STR_EMAIL_SENT_MESSAGE_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_SUCCESS_HEADER_STRING {
            get {
                return ResourceManager.GetString("STR_EMAIL_SUCCESS_HEADER_STRING", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_SUCCESS_MSG_FORMATTER {
            get {
                return ResourceManager.GetString("STR_EMAIL_SUCCESS_MSG_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_SUCCESS_TITLE {
            get {
                return ResourceManager.GetString("STR_EMAIL_SUCCESS_TITLE", resourceCulture);
            }
        }
        
        public static string STR_EMAIL_TO {
            get {
                return ResourceManager.GetString("STR_EMAIL_TO", resourceCulture);
            }
        }
        
        public static string STR_EMPTY_FORM {
            get {
                return ResourceManager.GetString("STR_EMPTY_FORM", resourceCulture);
            }
        }
        
        public static string STR_ENABLE_EMAIL {
            get {
                return ResourceManager.GetString("STR_ENABLE_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_ENABLE_SEARCH_TYPES {
            get {
                return ResourceManager.GetString("STR_ENABLE_SEARCH_TYPES", resourceCulture);
            }
        }
        
        public static string STR_ENABLE_WATERMARK {
            get {
                return ResourceManager.GetString("STR_ENABLE_WATERMARK", resourceCulture);
            }
        }
        
        public static string STR_ENTER_NAME_SEARCH_FOR {
            get {
                return ResourceManager.GetString("STR_ENTER_NAME_SEARCH_FOR", resourceCulture);
            }
        }
        
        public static string STR_ENTER_NEW_PASSWORD {
            get {
                return ResourceManager.GetString("STR_ENTER_NEW_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_ENTER_SEARCH {
            get {
                return ResourceManager.GetString("STR_ENTER_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_ENTER_STICKY_TEXT {
            get {
                return ResourceManager.GetString("STR_ENTER_STICKY_TEXT", resourceCulture);
            }
        }
        
        public static string STR_ENTER_THE_PHRASE {
            get {
                return ResourceManager.GetString("STR_ENTER_THE_PHRASE", resourceCulture);
            }
        }
        
        public static string STR_ENTIRE_REP {
            get {
                return ResourceManager.GetString("STR_ENTIRE_REP", resourceCulture);
            }
        }
        
        public static string STR_ENTRIES {
            get {
                return ResourceManager.GetString("STR_ENTRIES", resourceCulture);
            }
        }
        
        public static string STR_ENTRIES_LC {
            get {
                return ResourceManager.GetString("STR_ENTRIES_LC", resourceCulture);
            }
        }
        
        public static string STR_ENTRY {
            get {
                return ResourceManager.GetString("STR_ENTRY", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_HAS_NO_PAGES {
            get {
                return ResourceManager.GetString("STR_ENTRY_HAS_NO_PAGES", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_NAME {
            get {
                return ResourceManager.GetString("STR_ENTRY_NAME", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_NAMES {
            get {
                return ResourceManager.GetString("STR_ENTRY_NAMES", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_NOT_FOUND {
            get {
                return ResourceManager.GetString("STR_ENTRY_NOT_FOUND", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_NOT_FOUND_SHOW_ID {
            get {
                return ResourceManager.GetString("STR_ENTRY_NOT_FOUND_SHOW_ID", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_PERMISSION_DENIED {
            get {
                return ResourceManager.GetString("STR_ENTRY_PERMISSION_DENIED", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_PROPERTIES {
            get {
                return ResourceManager.GetString("STR_ENTRY_PROPERTIES", resourceCulture);
            }
        }
        
        public static string STR_ENTRY_TYPE {
            get {
                return ResourceManager.GetString("STR_ENTRY_TYPE", resourceCulture);
            }
        }
        
        public static string STR_ERR_LOADING_THUMBNAIL {
            get {
                return ResourceManager.GetString("STR_ERR_LOADING_THUMBNAIL", resourceCulture);
            }
        }
        
        public static string STR_ERR_LOADING_THUMBNAIL_WITH_CODE_FORMATTER {
            get {
                return ResourceManager.GetString("STR_ERR_LOADING_THUMBNAIL_WITH_CODE_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_ERR_THUMBNAIL_VOLUME_ACCESS_DENIED {
            get {
                return ResourceManager.GetString("STR_ERR_THUMBNAIL_VOLUME_ACCESS_DENIED", resourceCulture);
            }
        }
        
        public static string STR_ERROR_BACK_TO_WELCOME {
            get {
                return ResourceManager.GetString("STR_ERROR_BACK_TO_WELCOME", resourceCulture);
            }
        }
        
        public static string STR_ERROR_DEFAULT_MSG_1 {
            get {
                return ResourceManager.GetString("STR_ERROR_DEFAULT_MSG_1", resourceCulture);
            }
        }
        
        public static string STR_ERROR_DEFAULT_MSG_2 {
            get {
                return ResourceManager.GetString("STR_ERROR_DEFAULT_MSG_2", resourceCulture);
            }
        }
        
        public static string STR_ERROR_PAGE_TITLE {
            get {
                return ResourceManager.GetString("STR_ERROR_PAGE_TITLE", resourceCulture);
            }
        }
        
        public static string STR_EVENT {
            get {
                return ResourceManager.GetString("STR_EVENT", resourceCulture);
            }
        }
        
        public static string STR_EVENT_DATE {
            get {
                return ResourceManager.GetString("STR_EVENT_DATE", resourceCulture);
            }
        }
        
        public static string STR_EXPAND {
            get {
                return ResourceManager.GetString("STR_EXPAND", resourceCulture);
            }
        }
        
        public static string STR_EXPIRATIONWARNING {
            get {
                return ResourceManager.GetString("STR_EXPIRATIONWARNING", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_AUDIT_REASON_ERROR {
            get {
                return ResourceManager.GetString("STR_EXPORT_AUDIT_REASON_ERROR", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_AUDIT_REASON_XHR_ERROR {
            get {
                return ResourceManager.GetString("STR_EXPORT_AUDIT_REASON_XHR_ERROR", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_DOWNLOADING_MSG {
            get {
                return ResourceManager.GetString("STR_EXPORT_DOWNLOADING_MSG", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_FAILED_MSG {
            get {
                return ResourceManager.GetString("STR_EXPORT_FAILED_MSG", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_OPTIONS {
            get {
                return ResourceManager.GetString("STR_EXPORT_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_REASON_NEEDED {
            get {
                return ResourceManager.GetString("STR_EXPORT_REASON_NEEDED", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_REASON_REQUIRED {
            get {
                return ResourceManager.GetString("STR_EXPORT_REASON_REQUIRED", resourceCulture);
            }
        }
        
        public static string STR_EXPORT_REASON_SELECT {
            get {
                return ResourceManager.GetString("STR_EXPORT_REASON_SELECT", resourceCulture);
            }
        }
        
        public static string STR_EXTENSION {
            get {
                return ResourceManager.GetString("STR_EXTENSION", resourceCulture);
            }
        }
        
        public static string STR_EXTENSION_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_EXTENSION_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_FEBRUARY {
            get {
                return ResourceManager.GetString("STR_FEBRUARY", resourceCulture);
            }
        }
        
        public static string STR_FIELD {
            get {
                return ResourceManager.GetString("STR_FIELD", resourceCulture);
            }
        }
        
        public static string STR_FIELD_NAME {
            get {
                return ResourceManager.GetString("STR_FIELD_NAME", resourceCulture);
            }
        }
        
        public static string STR_FIELD_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_FIELD_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_FIELDS {
            get {
                return ResourceManager.GetString("STR_FIELDS", resourceCulture);
            }
        }
        
        public static string STR_FILINGDATE {
            get {
                return ResourceManager.GetString("STR_FILINGDATE", resourceCulture);
            }
        }
        
        public static string STR_FIND_CREATE_BETWEEN {
            get {
                return ResourceManager.GetString("STR_FIND_CREATE_BETWEEN", resourceCulture);
            }
        }
        
        public static string STR_FIND_DOCUMENTS_RELATIONSHIPS {
            get {
                return ResourceManager.GetString("STR_FIND_DOCUMENTS_RELATIONSHIPS", resourceCulture);
            }
        }
        
        public static string STR_FIND_DOCUMENTS_TAGS {
            get {
                return ResourceManager.GetString("STR_FIND_DOCUMENTS_TAGS", resourceCulture);
            }
        }
        
        public static string STR_FIND_DOCUMENTS_THAT {
            get {
                return ResourceManager.GetString("STR_FIND_DOCUMENTS_THAT", resourceCulture);
            }
        }
        
        public static string STR_FIND_EDOC_EXTENSION {
            get {
                return ResourceManager.GetString("STR_FIND_EDOC_EXTENSION", resourceCulture);
            }
        }
        
        public static string STR_FIND_EDOCS {
            get {
                return ResourceManager.GetString("STR_FIND_EDOCS", resourceCulture);
            }
        }
        
        public static string STR_FIND_FROZEN {
            get {
                return ResourceManager.GetString("STR_FIND_FROZEN", resourceCulture);
            }
        }
        
        public static string STR_FIND_HAS_PAGES {
            get {
                return ResourceManager.GetString("STR_FIND_HAS_PAGES", resourceCulture);
            }
        }
        
        public static string STR_FIND_MODIFY_BETWEEN {
            get {
                return ResourceManager.GetString("STR_FIND_MODIFY_BETWEEN", resourceCulture);
            }
        }
        
        public static string STR_FIND_NO_PAGES {
            get {
                return ResourceManager.GetString("STR_FIND_NO_PAGES", resourceCulture);
            }
        }
        
        public static string STR_FIND_NON_EDOCS {
            get {
                return ResourceManager.GetString("STR_FIND_NON_EDOCS", resourceCulture);
            }
        }
        
        public static string STR_FIND_NON_PERMANENT {
            get {
                return ResourceManager.GetString("STR_FIND_NON_PERMANENT", resourceCulture);
            }
        }
        
        public static string STR_FIND_NON_VITAL {
            get {
                return ResourceManager.GetString("STR_FIND_NON_VITAL", resourceCulture);
            }
        }
        
        public static string STR_FIND_NOT_FROZEN {
            get {
                return ResourceManager.GetString("STR_FIND_NOT_FROZEN", resourceCulture);
            }
        }
        
        public static string STR_FIND_PERMANENT {
            get {
                return ResourceManager.GetString("STR_FIND_PERMANENT", resourceCulture);
            }
        }
        
        public static string STR_FIND_RECORDS_THAT {
            get {
                return ResourceManager.GetString("STR_FIND_RECORDS_THAT", resourceCulture);
            }
        }
        
        public static string STR_FIND_VITAL {
            get {
                return ResourceManager.GetString("STR_FIND_VITAL", resourceCulture);
            }
        }
        
        public static string STR_FIRST {
            get {
                return ResourceManager.GetString("STR_FIRST", resourceCulture);
            }
        }
        
        public static string STR_FIRST_SET_SEARCH {
            get {
                return ResourceManager.GetString("STR_FIRST_SET_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_FIT_TO_HEIGHT {
            get {
                return ResourceManager.GetString("STR_FIT_TO_HEIGHT", resourceCulture);
            }
        }
        
        public static string STR_FIT_TO_PAGE {
            get {
                return ResourceManager.GetString("STR_FIT_TO_PAGE", resourceCulture);
            }
        }
        
        public static string STR_FIT_TO_WIDTH {
            get {
                return ResourceManager.GetString("STR_FIT_TO_WIDTH", resourceCulture);
            }
        }
        
        public static string STR_FLAGS {
            get {
                return ResourceManager.GetString("STR_FLAGS", resourceCulture);
            }
        }
        
        public static string STR_FOLDER {
            get {
                return ResourceManager.GetString("STR_FOLDER", resourceCulture);
            }
        }
        
        public static string STR_FOLDER_METATDATA_ERROR {
            get {
                return ResourceManager.GetString("STR_FOLDER_METATDATA_ERROR", resourceCulture);
            }
        }
        
        public static string STR_FOLDER_PROPERTIES {
            get {
                return ResourceManager.GetString("STR_FOLDER_PROPERTIES", resourceCulture);
            }
        }
        
        public static string STR_FOOTER_FORMATTER {
            get {
                return ResourceManager.GetString("STR_FOOTER_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_FOR {
            get {
                return ResourceManager.GetString("STR_FOR", resourceCulture);
            }
        }
        
        public static string STR_FREEHAND {
            get {
                return ResourceManager.GetString("STR_FREEHAND", resourceCulture);
            }
        }
        
        public static string STR_FRIDAY_ABBREV {
            get {
                return ResourceManager.GetString("STR_FRIDAY_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_FROM {
            get {
                return ResourceManager.GetString("STR_FROM", resourceCulture);
            }
        }
        
        public static string STR_FROM_EMAIL {
            get {
                return ResourceManager.GetString("STR_FROM_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_FROZEN {
            get {
                return ResourceManager.GetString("STR_FROZEN", resourceCulture);
            }
        }
        
        public static string STR_FROZEN_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_FROZEN_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_FROZEN_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_FROZEN_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_FROZEN_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_FROZEN_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_FULL_DOCUMENT_INFO {
            get {
                return ResourceManager.GetString("STR_FULL_DOCUMENT_INFO", resourceCulture);
            }
        }
        
        public static string STR_FULL_PATH {
            get {
                return ResourceManager.GetString("STR_FULL_PATH", resourceCulture);
            }
        }
        
        public static string STR_FULLSCREEN {
            get {
                return ResourceManager.GetString("STR_FULLSCREEN", resourceCulture);
            }
        }
        
        public static string STR_FUZZY_OPTIONS {
            get {
                return ResourceManager.GetString("STR_FUZZY_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_FUZZY_SEARCH {
            get {
                return ResourceManager.GetString("STR_FUZZY_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_GENERATING_PDF {
            get {
                return ResourceManager.GetString("STR_GENERATING_PDF", resourceCulture);
            }
        }
        
        public static string STR_GO {
            get {
                return ResourceManager.GetString("STR_GO", resourceCulture);
            }
        }
        
        public static string STR_GO_TO_PARENT {
            get {
                return ResourceManager.GetString("STR_GO_TO_PARENT", resourceCulture);
            }
        }
        
        public static string STR_GOOGLE_CHROME {
            get {
                return ResourceManager.GetString("STR_GOOGLE_CHROME", resourceCulture);
            }
        }
        
        public static string STR_GRAYSCALE {
            get {
                return ResourceManager.GetString("STR_GRAYSCALE", resourceCulture);
            }
        }
        
        public static string STR_HAS_PAGES {
            get {
                return ResourceManager.GetString("STR_HAS_PAGES", resourceCulture);
            }
        }
        
        public static string STR_HAS_PAGES_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_HAS_PAGES_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_HAS_PAGES_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_HAS_PAGES_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_HAS_PAGES_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_HAS_PAGES_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_HAS_SIGNATURES {
            get {
                return ResourceManager.GetString("STR_HAS_SIGNATURES", resourceCulture);
            }
        }
        
        public static string STR_HAVE_BEEN {
            get {
                return ResourceManager.GetString("STR_HAVE_BEEN", resourceCulture);
            }
        }
        
        public static string STR_HELP {
            get {
                return ResourceManager.GetString("STR_HELP", resourceCulture);
            }
        }
        
        public static string STR_HELP_FORMAT {
            get {
                return ResourceManager.GetString("STR_HELP_FORMAT", resourceCulture);
            }
        }
        
        public static string STR_HELP_FORMAT_LOCAL {
            get {
                return ResourceManager.GetString("STR_HELP_FORMAT_LOCAL", resourceCulture);
            }
        }
        
        public static string STR_HIDE {
            get {
                return ResourceManager.GetString("STR_HIDE", resourceCulture);
            }
        }
        
        public static string STR_HIDE_HISTORY_TEXT {
            get {
                return ResourceManager.GetString("STR_HIDE_HISTORY_TEXT", resourceCulture);
            }
        }
        
        public static string STR_HIGH_IMAGE_QUALITY {
            get {
                return ResourceManager.GetString("STR_HIGH_IMAGE_QUALITY", resourceCulture);
            }
        }
        
        public static string STR_HIGH_QUALITY_DESC {
            get {
                return ResourceManager.GetString("STR_HIGH_QUALITY_DESC", resourceCulture);
            }
        }
        
        public static string STR_HIGHESTPAGE {
            get {
                return ResourceManager.GetString("STR_HIGHESTPAGE", resourceCulture);
            }
        }
        
        public static string STR_HIGHLIGHT {
            get {
                return ResourceManager.GetString("STR_HIGHLIGHT", resourceCulture);
            }
        }
        
        public static string STR_HISTORY {
            get {
                return ResourceManager.GetString("STR_HISTORY", resourceCulture);
            }
        }
        
        public static string STR_HITS {
            get {
                return ResourceManager.GetString("STR_HITS", resourceCulture);
            }
        }
        
        public static string STR_HOME {
            get {
                return ResourceManager.GetString("STR_HOME", resourceCulture);
            }
        }
        
        public static string STR_ICON {
            get {
                return ResourceManager.GetString("STR_ICON", resourceCulture);
            }
        }
        
        public static string STR_ID {
            get {
                return ResourceManager.GetString("STR_ID", resourceCulture);
            }
        }
        
        public static string STR_IMAGE_NOT_AVAILABLE {
            get {
                return ResourceManager.GetString("STR_IMAGE_NOT_AVAILABLE", resourceCulture);
            }
        }
        
        public static string STR_IMAGE_PANE {
            get {
                return ResourceManager.GetString("STR_IMAGE_PANE", resourceCulture);
            }
        }
        
        public static string STR_IMAGE_PANE_ONLY {
            get {
                return ResourceManager.GetString("STR_IMAGE_PANE_ONLY", resourceCulture);
            }
        }
        
        public static string STR_IMPORTANT {
            get {
                return ResourceManager.GetString("STR_IMPORTANT", resourceCulture);
            }
        }
        
        public static string STR_INCLUDE_ANNOTATIONS {
            get {
                return ResourceManager.GetString("STR_INCLUDE_ANNOTATIONS", resourceCulture);
            }
        }
        
        public static string STR_INCLUDE_HIGHLIGHTS {
            get {
                return ResourceManager.GetString("STR_INCLUDE_HIGHLIGHTS", resourceCulture);
            }
        }
        
        public static string STR_INCLUDE_REDACTIONS {
            get {
                return ResourceManager.GetString("STR_INCLUDE_REDACTIONS", resourceCulture);
            }
        }
        
        public static string STR_INDEPENDENT_FIELD {
            get {
                return ResourceManager.GetString("STR_INDEPENDENT_FIELD", resourceCulture);
            }
        }
        
        public static string STR_INDEPENDENT_FIELD_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_INDEPENDENT_FIELD_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_INDEPENDENT_FIELD_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_INDEPENDENT_FIELD_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_INDEPENDENT_FIELD_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_INDEPENDENT_FIELD_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_INDEX {
            get {
                return ResourceManager.GetString("STR_INDEX", resourceCulture);
            }
        }
        
        public static string STR_INFORMATIONAL {
            get {
                return ResourceManager.GetString("STR_INFORMATIONAL", resourceCulture);
            }
        }
        
        public static string STR_INVALID_EMAIL {
            get {
                return ResourceManager.GetString("STR_INVALID_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_INVALID_INDEX {
            get {
                return ResourceManager.GetString("STR_INVALID_INDEX", resourceCulture);
            }
        }
        
        public static string STR_INVALID_LICENSE {
            get {
                return ResourceManager.GetString("STR_INVALID_LICENSE", resourceCulture);
            }
        }
        
        public static string STR_IS_INDEXED {
            get {
                return ResourceManager.GetString("STR_IS_INDEXED", resourceCulture);
            }
        }
        
        public static string STR_IS_LATEST_LINK_GROUP {
            get {
                return ResourceManager.GetString("STR_IS_LATEST_LINK_GROUP", resourceCulture);
            }
        }
        
        public static string STR_JANUARY {
            get {
                return ResourceManager.GetString("STR_JANUARY", resourceCulture);
            }
        }
        
        public static string STR_JULY {
            get {
                return ResourceManager.GetString("STR_JULY", resourceCulture);
            }
        }
        
        public static string STR_JUMP_TO_THUMBNAIL {
            get {
                return ResourceManager.GetString("STR_JUMP_TO_THUMBNAIL", resourceCulture);
            }
        }
        
        public static string STR_JUNE {
            get {
                return ResourceManager.GetString("STR_JUNE", resourceCulture);
            }
        }
        
        public static string STR_LANGUAGE_OPTIONS {
            get {
                return ResourceManager.GetString("STR_LANGUAGE_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_OBNEVIO_WEBLINK {
            get {
                return ResourceManager.GetString("STR_OBNEVIO_WEBLINK", resourceCulture);
            }
        }

        public static string STR_LAST {
            get {
                return ResourceManager.GetString("STR_LAST", resourceCulture);
            }
        }

        public static string STR_LAST_DISPOSITION_ACTION {
            get {
                return ResourceManager.GetString("STR_LAST_DISPOSITION_ACTION", resourceCulture);
            }
        }
        
        public static string STR_LAST_MOD {
            get {
                return ResourceManager.GetString("STR_LAST_MOD", resourceCulture);
            }
        }
        
        public static string STR_LAST_MODIFIED {
            get {
                return ResourceManager.GetString("STR_LAST_MODIFIED", resourceCulture);
            }
        }
        
        public static string STR_LAST_MODIFIED_DISPLAY {
            get {
                return ResourceManager.GetString("STR_LAST_MODIFIED_DISPLAY", resourceCulture);
            }
        }
        
        public static string STR_LAST_REVIEW_DATE {
            get {
                return ResourceManager.GetString("STR_LAST_REVIEW_DATE", resourceCulture);
            }
        }
        
        public static string STR_LAST_SET_SEARCH {
            get {
                return ResourceManager.GetString("STR_LAST_SET_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_LATEST_REVISION {
            get {
                return ResourceManager.GetString("STR_LATEST_REVISION", resourceCulture);
            }
        }
        
        public static string STR_LF_PASSWORD_AUTH_AUTO {
            get {
                return ResourceManager.GetString("STR_LF_PASSWORD_AUTH_AUTO", resourceCulture);
            }
        }
        
        public static string STR_LF_PASSWORD_AUTH_PROMPT {
            get {
                return ResourceManager.GetString("STR_LF_PASSWORD_AUTH_PROMPT", resourceCulture);
            }
        }
        
        public static string STR_LICENSE_EXPIRED {
            get {
                return ResourceManager.GetString("STR_LICENSE_EXPIRED", resourceCulture);
            }
        }
        
        public static string STR_LIMIT_MESSAGE {
            get {
                return ResourceManager.GetString("STR_LIMIT_MESSAGE", resourceCulture);
            }
        }
        
        public static string STR_LIMIT_SEARCH_FOLDER {
            get {
                return ResourceManager.GetString("STR_LIMIT_SEARCH_FOLDER", resourceCulture);
            }
        }
        
        public static string STR_LINE {
            get {
                return ResourceManager.GetString("STR_LINE", resourceCulture);
            }
        }
        
        public static string STR_LINK {
            get {
                return ResourceManager.GetString("STR_LINK", resourceCulture);
            }
        }
        
        public static string STR_LINK_GROUP_NOTES {
            get {
                return ResourceManager.GetString("STR_LINK_GROUP_NOTES", resourceCulture);
            }
        }
        
        public static string STR_LINK_GROUP_NUMBER {
            get {
                return ResourceManager.GetString("STR_LINK_GROUP_NUMBER", resourceCulture);
            }
        }
        
        public static string STR_LINK_GROUPS {
            get {
                return ResourceManager.GetString("STR_LINK_GROUPS", resourceCulture);
            }
        }
        
        public static string STR_LINKED_DOCUMENTS {
            get {
                return ResourceManager.GetString("STR_LINKED_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string STR_LINKS {
            get {
                return ResourceManager.GetString("STR_LINKS", resourceCulture);
            }
        }
        
        public static string STR_LINKTYPE {
            get {
                return ResourceManager.GetString("STR_LINKTYPE", resourceCulture);
            }
        }
        
        public static string STR_LOADING {
            get {
                return ResourceManager.GetString("STR_LOADING", resourceCulture);
            }
        }
        
        public static string STR_LOCATION {
            get {
                return ResourceManager.GetString("STR_LOCATION", resourceCulture);
            }
        }
        
        public static string STR_LOCATION_ID {
            get {
                return ResourceManager.GetString("STR_LOCATION_ID", resourceCulture);
            }
        }
        
        public static string STR_LOCATION_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_LOCATION_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_LOCK_OWNER_NAME {
            get {
                return ResourceManager.GetString("STR_LOCK_OWNER_NAME", resourceCulture);
            }
        }
        
        public static string STR_LOG_IN {
            get {
                return ResourceManager.GetString("STR_LOG_IN", resourceCulture);
            }
        }
        
        public static string STR_LOGGING {
            get {
                return ResourceManager.GetString("STR_LOGGING", resourceCulture);
            }
        }
        
        public static string STR_LOGGING_LEVEL {
            get {
                return ResourceManager.GetString("STR_LOGGING_LEVEL", resourceCulture);
            }
        }
        
        public static string STR_LOGIN {
            get {
                return ResourceManager.GetString("STR_LOGIN", resourceCulture);
            }
        }
        
        public static string STR_LOGOUT {
            get {
                return ResourceManager.GetString("STR_LOGOUT", resourceCulture);
            }
        }
        
        public static string STR_LOST_CONNECTION_MSG {
            get {
                return ResourceManager.GetString("STR_LOST_CONNECTION_MSG", resourceCulture);
            }
        }
        
        public static string STR_LOW_QUALITY_DESC {
            get {
                return ResourceManager.GetString("STR_LOW_QUALITY_DESC", resourceCulture);
            }
        }
        
        public static string STR_MARCH {
            get {
                return ResourceManager.GetString("STR_MARCH", resourceCulture);
            }
        }
        
        public static string STR_MAX_BRANCH_LENGTH {
            get {
                return ResourceManager.GetString("STR_MAX_BRANCH_LENGTH", resourceCulture);
            }
        }
        
        public static string STR_MAY {
            get {
                return ResourceManager.GetString("STR_MAY", resourceCulture);
            }
        }
        
        public static string STR_MESSAGE {
            get {
                return ResourceManager.GetString("STR_MESSAGE", resourceCulture);
            }
        }
        
        public static string STR_MESSAGE_PROMPT {
            get {
                return ResourceManager.GetString("STR_MESSAGE_PROMPT", resourceCulture);
            }
        }
        
        public static string STR_METADATA {
            get {
                return ResourceManager.GetString("STR_METADATA", resourceCulture);
            }
        }
        
        public static string STR_MICROSOFT_EDGE {
            get {
                return ResourceManager.GetString("STR_MICROSOFT_EDGE", resourceCulture);
            }
        }
        
        public static string STR_MIMETYPE {
            get {
                return ResourceManager.GetString("STR_MIMETYPE", resourceCulture);
            }
        }
        
        public static string STR_MIN_FIELDS_TEMPLATE_SEARCH_ERR_FORMATTER {
            get {
                return ResourceManager.GetString("STR_MIN_FIELDS_TEMPLATE_SEARCH_ERR_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_MOBILE_BREADCRUMB_LBL {
            get {
                return ResourceManager.GetString("STR_MOBILE_BREADCRUMB_LBL", resourceCulture);
            }
        }
        
        public static string STR_MOBILE_GO_TO_TOP {
            get {
                return ResourceManager.GetString("STR_MOBILE_GO_TO_TOP", resourceCulture);
            }
        }
        
        public static string STR_MOBILE_IMAGE_ONLY {
            get {
                return ResourceManager.GetString("STR_MOBILE_IMAGE_ONLY", resourceCulture);
            }
        }
        
        public static string STR_MOBILE_SHOW_ALL {
            get {
                return ResourceManager.GetString("STR_MOBILE_SHOW_ALL", resourceCulture);
            }
        }
        
        public static string STR_MOBILE_VIEW_IMAGE_ONLY {
            get {
                return ResourceManager.GetString("STR_MOBILE_VIEW_IMAGE_ONLY", resourceCulture);
            }
        }
        
        public static string STR_MODIFICATION_DATE {
            get {
                return ResourceManager.GetString("STR_MODIFICATION_DATE", resourceCulture);
            }
        }
        
        public static string STR_MODIFICATION_DATE_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_MODIFICATION_DATE_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_MODIFICATION_DATE_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_MODIFICATION_DATE_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_MODIFIED {
            get {
                return ResourceManager.GetString("STR_MODIFIED", resourceCulture);
            }
        }
        
        public static string STR_MODIFIED_BY_TEXT {
            get {
                return ResourceManager.GetString("STR_MODIFIED_BY_TEXT", resourceCulture);
            }
        }
        
        public static string STR_MODIFIER_NAME {
            get {
                return ResourceManager.GetString("STR_MODIFIER_NAME", resourceCulture);
            }
        }
        
        public static string STR_MODIFY_DATE_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_MODIFY_DATE_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_MONDAY_ABBREV {
            get {
                return ResourceManager.GetString("STR_MONDAY_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_MONOCHROME_DOCUMENT_SEARCH_HIGHLIGHTING {
            get {
                return ResourceManager.GetString("STR_MONOCHROME_DOCUMENT_SEARCH_HIGHLIGHTING", resourceCulture);
            }
        }
        
        public static string STR_MONTH {
            get {
                return ResourceManager.GetString("STR_MONTH", resourceCulture);
            }
        }
        
        public static string STR_MORE {
            get {
                return ResourceManager.GetString("STR_MORE", resourceCulture);
            }
        }
        
        public static string STR_MOVE_COLUMN_DOWN {
            get {
                return ResourceManager.GetString("STR_MOVE_COLUMN_DOWN", resourceCulture);
            }
        }
        
        public static string STR_MOVE_COLUMN_UP {
            get {
                return ResourceManager.GetString("STR_MOVE_COLUMN_UP", resourceCulture);
            }
        }
        
        public static string STR_MOZILLA_DIV_TOO_BIG_LINE_1 {
            get {
                return ResourceManager.GetString("STR_MOZILLA_DIV_TOO_BIG_LINE_1", resourceCulture);
            }
        }
        
        public static string STR_MOZILLA_DIV_TOO_BIG_LINE_2 {
            get {
                return ResourceManager.GetString("STR_MOZILLA_DIV_TOO_BIG_LINE_2", resourceCulture);
            }
        }
        
        public static string STR_MOZILLA_FIREFOX {
            get {
                return ResourceManager.GetString("STR_MOZILLA_FIREFOX", resourceCulture);
            }
        }
        
        public static string STR_MY_WEBLINK {
            get {
                return ResourceManager.GetString("STR_MY_WEBLINK", resourceCulture);
            }
        }
        
        public static string STR_NAME {
            get {
                return ResourceManager.GetString("STR_NAME", resourceCulture);
            }
        }
        
        public static string STR_NAME_NOT_EMPTY {
            get {
                return ResourceManager.GetString("STR_NAME_NOT_EMPTY", resourceCulture);
            }
        }
        
        public static string STR_NAME_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_NAME_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_NEED_TO_BE {
            get {
                return ResourceManager.GetString("STR_NEED_TO_BE", resourceCulture);
            }
        }
        
        public static string STR_NEW_SEARCH {
            get {
                return ResourceManager.GetString("STR_NEW_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_NEXT {
            get {
                return ResourceManager.GetString("STR_NEXT", resourceCulture);
            }
        }
        
        public static string STR_NEXT_PAGE {
            get {
                return ResourceManager.GetString("STR_NEXT_PAGE", resourceCulture);
            }
        }
        
        public static string STR_NEXT_RESULT_SET {
            get {
                return ResourceManager.GetString("STR_NEXT_RESULT_SET", resourceCulture);
            }
        }
        
        public static string STR_NEXT_REVIEW_DATE {
            get {
                return ResourceManager.GetString("STR_NEXT_REVIEW_DATE", resourceCulture);
            }
        }
        
        public static string STR_NEXT_SET {
            get {
                return ResourceManager.GetString("STR_NEXT_SET", resourceCulture);
            }
        }
        
        public static string STR_NEXT_SET_SEARCH {
            get {
                return ResourceManager.GetString("STR_NEXT_SET_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_NO {
            get {
                return ResourceManager.GetString("STR_NO", resourceCulture);
            }
        }
        
        public static string STR_NO_ATTACHMENT_DATA_PROMPT {
            get {
                return ResourceManager.GetString("STR_NO_ATTACHMENT_DATA_PROMPT", resourceCulture);
            }
        }
        
        public static string STR_NO_CAP {
            get {
                return ResourceManager.GetString("STR_NO_CAP", resourceCulture);
            }
        }
        
        public static string STR_NO_ENTRIES {
            get {
                return ResourceManager.GetString("STR_NO_ENTRIES", resourceCulture);
            }
        }
        
        public static string STR_NO_FIELDS_SET {
            get {
                return ResourceManager.GetString("STR_NO_FIELDS_SET", resourceCulture);
            }
        }
        
        public static string STR_NO_IMAGE_DATA {
            get {
                return ResourceManager.GetString("STR_NO_IMAGE_DATA", resourceCulture);
            }
        }
        
        public static string STR_NO_LINK_GROUP {
            get {
                return ResourceManager.GetString("STR_NO_LINK_GROUP", resourceCulture);
            }
        }
        
        public static string STR_NO_METADATA_ASSIGNED {
            get {
                return ResourceManager.GetString("STR_NO_METADATA_ASSIGNED", resourceCulture);
            }
        }
        
        public static string STR_NO_REPOSITORIES_SET_UP {
            get {
                return ResourceManager.GetString("STR_NO_REPOSITORIES_SET_UP", resourceCulture);
            }
        }
        
        public static string STR_NO_RESULTS_FOUND {
            get {
                return ResourceManager.GetString("STR_NO_RESULTS_FOUND", resourceCulture);
            }
        }
        
        public static string STR_NO_RESULTS_YET_EXPLANATION {
            get {
                return ResourceManager.GetString("STR_NO_RESULTS_YET_EXPLANATION", resourceCulture);
            }
        }
        
        public static string STR_NO_RESULTS_YET_HEADING {
            get {
                return ResourceManager.GetString("STR_NO_RESULTS_YET_HEADING", resourceCulture);
            }
        }
        
        public static string STR_NO_SEARCH_CRITERIA_SPECIFIED {
            get {
                return ResourceManager.GetString("STR_NO_SEARCH_CRITERIA_SPECIFIED", resourceCulture);
            }
        }
        
        public static string STR_NO_TEMPLATE_ASSIGNED {
            get {
                return ResourceManager.GetString("STR_NO_TEMPLATE_ASSIGNED", resourceCulture);
            }
        }
        
        public static string STR_NO_TEXT_DATA {
            get {
                return ResourceManager.GetString("STR_NO_TEXT_DATA", resourceCulture);
            }
        }
        
        public static string STR_NO_VALID_SEARCH_CRITERIA {
            get {
                return ResourceManager.GetString("STR_NO_VALID_SEARCH_CRITERIA", resourceCulture);
            }
        }
        
        public static string STR_NONE {
            get {
                return ResourceManager.GetString("STR_NONE", resourceCulture);
            }
        }
        
        public static string STR_NORMAL_MODE {
            get {
                return ResourceManager.GetString("STR_NORMAL_MODE", resourceCulture);
            }
        }
        
        public static string STR_NOT {
            get {
                return ResourceManager.GetString("STR_NOT", resourceCulture);
            }
        }
        
        public static string STR_NOT_SUPPORT_VIDEO_ERROR {
            get {
                return ResourceManager.GetString("STR_NOT_SUPPORT_VIDEO_ERROR", resourceCulture);
            }
        }
        
        public static string STR_NOTES {
            get {
                return ResourceManager.GetString("STR_NOTES", resourceCulture);
            }
        }
        
        public static string STR_NOTHING {
            get {
                return ResourceManager.GetString("STR_NOTHING", resourceCulture);
            }
        }
        
        public static string STR_NOVEMBER {
            get {
                return ResourceManager.GetString("STR_NOVEMBER", resourceCulture);
            }
        }
        
        public static string STR_NUMBER_OF_LETTERS {
            get {
                return ResourceManager.GetString("STR_NUMBER_OF_LETTERS", resourceCulture);
            }
        }
        
        public static string STR_OCR_ALL {
            get {
                return ResourceManager.GetString("STR_OCR_ALL", resourceCulture);
            }
        }
        
        public static string STR_OCR_NO_PAGES {
            get {
                return ResourceManager.GetString("STR_OCR_NO_PAGES", resourceCulture);
            }
        }
        
        public static string STR_OCR_NONE {
            get {
                return ResourceManager.GetString("STR_OCR_NONE", resourceCulture);
            }
        }
        
        public static string STR_OCR_SOME {
            get {
                return ResourceManager.GetString("STR_OCR_SOME", resourceCulture);
            }
        }
        
        public static string STR_OCRD {
            get {
                return ResourceManager.GetString("STR_OCRD", resourceCulture);
            }
        }
        
        public static string STR_OCTOBER {
            get {
                return ResourceManager.GetString("STR_OCTOBER", resourceCulture);
            }
        }
        
        public static string STR_OF {
            get {
                return ResourceManager.GetString("STR_OF", resourceCulture);
            }
        }
        
        public static string STR_OK {
            get {
                return ResourceManager.GetString("STR_OK", resourceCulture);
            }
        }
        
        public static string STR_OPEN_IMAGES_USING {
            get {
                return ResourceManager.GetString("STR_OPEN_IMAGES_USING", resourceCulture);
            }
        }
        
        public static string STR_OPEN_IN_OBNEVIO_WEBLINK {
            get {
                return ResourceManager.GetString("STR_OPEN_IN_OBNEVIO_WEBLINK", resourceCulture);
            }
        }
        
        public static string STR_OPEN_IN_OBNEVIO_WEBLINK_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_OPEN_IN_OBNEVIO_WEBLINK_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_OR {
            get {
                return ResourceManager.GetString("STR_OR", resourceCulture);
            }
        }
        
        public static string STR_OTHER_ELECTRONIC_DOCUMENTS {
            get {
                return ResourceManager.GetString("STR_OTHER_ELECTRONIC_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string STR_OVERRIDE_EMAIL {
            get {
                return ResourceManager.GetString("STR_OVERRIDE_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_OVERRIDE_LOGGING {
            get {
                return ResourceManager.GetString("STR_OVERRIDE_LOGGING", resourceCulture);
            }
        }
        
        public static string STR_OVERRIDE_WATERMARK {
            get {
                return ResourceManager.GetString("STR_OVERRIDE_WATERMARK", resourceCulture);
            }
        }
        
        public static string STR_OWNER {
            get {
                return ResourceManager.GetString("STR_OWNER", resourceCulture);
            }
        }
        
        public static string STR_OWNER_NAME {
            get {
                return ResourceManager.GetString("STR_OWNER_NAME", resourceCulture);
            }
        }
        
        public static string STR_PAGE_0_0 {
            get {
                return ResourceManager.GetString("STR_PAGE_0_0", resourceCulture);
            }
        }
        
        public static string STR_PAGE_1_1 {
            get {
                return ResourceManager.GetString("STR_PAGE_1_1", resourceCulture);
            }
        }
        
        public static string STR_PAGE_ABBREV {
            get {
                return ResourceManager.GetString("STR_PAGE_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_PAGE_COUNT {
            get {
                return ResourceManager.GetString("STR_PAGE_COUNT", resourceCulture);
            }
        }
        
        public static string STR_PAGE_HEADING {
            get {
                return ResourceManager.GetString("STR_PAGE_HEADING", resourceCulture);
            }
        }
        
        public static string STR_PAGE_NUM_CAPTION_1 {
            get {
                return ResourceManager.GetString("STR_PAGE_NUM_CAPTION_1", resourceCulture);
            }
        }
        
        public static string STR_PAGE_NUM_CAPTION_2 {
            get {
                return ResourceManager.GetString("STR_PAGE_NUM_CAPTION_2", resourceCulture);
            }
        }
        
        public static string STR_PAGE_NUMBER_LABEL {
            get {
                return ResourceManager.GetString("STR_PAGE_NUMBER_LABEL", resourceCulture);
            }
        }
        
        public static string STR_PAGE_RANGE_EXAMPLE {
            get {
                return ResourceManager.GetString("STR_PAGE_RANGE_EXAMPLE", resourceCulture);
            }
        }
        
        public static string STR_PAGES_MAYBE_PLURAL {
            get {
                return ResourceManager.GetString("STR_PAGES_MAYBE_PLURAL", resourceCulture);
            }
        }
        
        public static string STR_PAN {
            get {
                return ResourceManager.GetString("STR_PAN", resourceCulture);
            }
        }
        
        public static string STR_PARAGRAPHS_WORDS {
            get {
                return ResourceManager.GetString("STR_PARAGRAPHS_WORDS", resourceCulture);
            }
        }
        
        public static string STR_PARAM_MUST_BE_IN_QUOTES {
            get {
                return ResourceManager.GetString("STR_PARAM_MUST_BE_IN_QUOTES", resourceCulture);
            }
        }
        
        public static string STR_PARENTID {
            get {
                return ResourceManager.GetString("STR_PARENTID", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD {
            get {
                return ResourceManager.GetString("STR_PASSWORD", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_CHANGE_FORBIDDEN {
            get {
                return ResourceManager.GetString("STR_PASSWORD_CHANGE_FORBIDDEN", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_CONTAINUSERNAME {
            get {
                return ResourceManager.GetString("STR_PASSWORD_CONTAINUSERNAME", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_EXPIRED {
            get {
                return ResourceManager.GetString("STR_PASSWORD_EXPIRED", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_LOGIN_NOT_ALLOWED_MSG {
            get {
                return ResourceManager.GetString("STR_PASSWORD_LOGIN_NOT_ALLOWED_MSG", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_TOOSHORT {
            get {
                return ResourceManager.GetString("STR_PASSWORD_TOOSHORT", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_TOOSHORT2 {
            get {
                return ResourceManager.GetString("STR_PASSWORD_TOOSHORT2", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_TOOSIMPLE {
            get {
                return ResourceManager.GetString("STR_PASSWORD_TOOSIMPLE", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_TOOSIMPLE2 {
            get {
                return ResourceManager.GetString("STR_PASSWORD_TOOSIMPLE2", resourceCulture);
            }
        }
        
        public static string STR_PASSWORD_USEDBEFORE {
            get {
                return ResourceManager.GetString("STR_PASSWORD_USEDBEFORE", resourceCulture);
            }
        }
        
        public static string STR_PASSWORDS_NOMATCH {
            get {
                return ResourceManager.GetString("STR_PASSWORDS_NOMATCH", resourceCulture);
            }
        }
        
        public static string STR_PATH {
            get {
                return ResourceManager.GetString("STR_PATH", resourceCulture);
            }
        }
        
        public static string STR_PDF_CONNECTION_ERROR {
            get {
                return ResourceManager.GetString("STR_PDF_CONNECTION_ERROR", resourceCulture);
            }
        }
        
        public static string STR_PDF_DOWNLOAD_1 {
            get {
                return ResourceManager.GetString("STR_PDF_DOWNLOAD_1", resourceCulture);
            }
        }
        
        public static string STR_PDF_DOWNLOAD_2 {
            get {
                return ResourceManager.GetString("STR_PDF_DOWNLOAD_2", resourceCulture);
            }
        }
        
        public static string STR_PDF_DOWNLOAD_3 {
            get {
                return ResourceManager.GetString("STR_PDF_DOWNLOAD_3", resourceCulture);
            }
        }
        
        public static string STR_PDF_ERROR {
            get {
                return ResourceManager.GetString("STR_PDF_ERROR", resourceCulture);
            }
        }
        
        public static string STR_PDF_EXPORT_OUT_OF_MEMORY {
            get {
                return ResourceManager.GetString("STR_PDF_EXPORT_OUT_OF_MEMORY", resourceCulture);
            }
        }
        
        public static string STR_PDF_FILES {
            get {
                return ResourceManager.GetString("STR_PDF_FILES", resourceCulture);
            }
        }
        
        public static string STR_PDF_GENERATION_ERROR {
            get {
                return ResourceManager.GetString("STR_PDF_GENERATION_ERROR", resourceCulture);
            }
        }
        
        public static string STR_PDF_NOT_CONFIGURED {
            get {
                return ResourceManager.GetString("STR_PDF_NOT_CONFIGURED", resourceCulture);
            }
        }
        
        public static string STR_PDF_PAGE_RANGE_ERROR {
            get {
                return ResourceManager.GetString("STR_PDF_PAGE_RANGE_ERROR", resourceCulture);
            }
        }
        
        public static string STR_PDF_POPUP_BLOCKED {
            get {
                return ResourceManager.GetString("STR_PDF_POPUP_BLOCKED", resourceCulture);
            }
        }
        
        public static string STR_PDF_PROMPT {
            get {
                return ResourceManager.GetString("STR_PDF_PROMPT", resourceCulture);
            }
        }
        
        public static string STR_PERCENTAGE_OF_WORD {
            get {
                return ResourceManager.GetString("STR_PERCENTAGE_OF_WORD", resourceCulture);
            }
        }
        
        public static string STR_PERIOD {
            get {
                return ResourceManager.GetString("STR_PERIOD", resourceCulture);
            }
        }
        
        public static string STR_PERMANENT_RECORDS {
            get {
                return ResourceManager.GetString("STR_PERMANENT_RECORDS", resourceCulture);
            }
        }
        
        public static string STR_PERMANENT_RECORDS_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_PERMANENT_RECORDS_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_PERMANENT_RECORDS_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_PERMANENT_RECORDS_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_PERMANENT_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_PERMANENT_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_PERMISSIONS {
            get {
                return ResourceManager.GetString("STR_PERMISSIONS", resourceCulture);
            }
        }
        
        public static string STR_PHRASE {
            get {
                return ResourceManager.GetString("STR_PHRASE", resourceCulture);
            }
        }
        
        public static string STR_PLOCK_OWNER_NAME {
            get {
                return ResourceManager.GetString("STR_PLOCK_OWNER_NAME", resourceCulture);
            }
        }
        
        public static string STR_PLOCK_OWNER_SID {
            get {
                return ResourceManager.GetString("STR_PLOCK_OWNER_SID", resourceCulture);
            }
        }
        
        public static string STR_POLYGON {
            get {
                return ResourceManager.GetString("STR_POLYGON", resourceCulture);
            }
        }
        
        public static string STR_POWERED_BY {
            get {
                return ResourceManager.GetString("STR_POWERED_BY", resourceCulture);
            }
        }
        
        public static string STR_POWERED_BY_EMAIL {
            get {
                return ResourceManager.GetString("STR_POWERED_BY_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_POWERED_BY_HTML {
            get {
                return ResourceManager.GetString("STR_POWERED_BY_HTML", resourceCulture);
            }
        }
        
        public static string STR_PREFERENCES {
            get {
                return ResourceManager.GetString("STR_PREFERENCES", resourceCulture);
            }
        }
        
        public static string STR_PREV_RESULT_SET {
            get {
                return ResourceManager.GetString("STR_PREV_RESULT_SET", resourceCulture);
            }
        }
        
        public static string STR_PREVIOUS {
            get {
                return ResourceManager.GetString("STR_PREVIOUS", resourceCulture);
            }
        }
        
        public static string STR_PREVIOUS_PAGE {
            get {
                return ResourceManager.GetString("STR_PREVIOUS_PAGE", resourceCulture);
            }
        }
        
        public static string STR_PREVIOUS_SET {
            get {
                return ResourceManager.GetString("STR_PREVIOUS_SET", resourceCulture);
            }
        }
        
        public static string STR_PREVIOUS_SET_SEARCH {
            get {
                return ResourceManager.GetString("STR_PREVIOUS_SET_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_PRINT {
            get {
                return ResourceManager.GetString("STR_PRINT", resourceCulture);
            }
        }
        
        public static string STR_PRINT_AUDIT_REASON_ERROR {
            get {
                return ResourceManager.GetString("STR_PRINT_AUDIT_REASON_ERROR", resourceCulture);
            }
        }
        
        public static string STR_PRINT_INSTRUCTIONS {
            get {
                return ResourceManager.GetString("STR_PRINT_INSTRUCTIONS", resourceCulture);
            }
        }
        
        public static string STR_PROVIDER_NAME {
            get {
                return ResourceManager.GetString("STR_PROVIDER_NAME", resourceCulture);
            }
        }
        
        public static string STR_PW_TOO_LONG {
            get {
                return ResourceManager.GetString("STR_PW_TOO_LONG", resourceCulture);
            }
        }
        
        public static string STR_QUICK_SEARCH_OPTIONS {
            get {
                return ResourceManager.GetString("STR_QUICK_SEARCH_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_REASON {
            get {
                return ResourceManager.GetString("STR_REASON", resourceCulture);
            }
        }
        
        public static string STR_REASON_FOR_EXPORTING {
            get {
                return ResourceManager.GetString("STR_REASON_FOR_EXPORTING", resourceCulture);
            }
        }
        
        public static string STR_RECORD_FOLDER {
            get {
                return ResourceManager.GetString("STR_RECORD_FOLDER", resourceCulture);
            }
        }
        
        public static string STR_RECORD_SERIES {
            get {
                return ResourceManager.GetString("STR_RECORD_SERIES", resourceCulture);
            }
        }
        
        public static string STR_RECORDS {
            get {
                return ResourceManager.GetString("STR_RECORDS", resourceCulture);
            }
        }
        
        public static string STR_RECORDS_MANAGEMENT {
            get {
                return ResourceManager.GetString("STR_RECORDS_MANAGEMENT", resourceCulture);
            }
        }
        
        public static string STR_RECORDS_MANAGEMENT_SEARCH {
            get {
                return ResourceManager.GetString("STR_RECORDS_MANAGEMENT_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_RECTANGLE {
            get {
                return ResourceManager.GetString("STR_RECTANGLE", resourceCulture);
            }
        }
        
        public static string STR_REGISTERED_TO {
            get {
                return ResourceManager.GetString("STR_REGISTERED_TO", resourceCulture);
            }
        }
        
        public static string STR_RELATIONSHIP {
            get {
                return ResourceManager.GetString("STR_RELATIONSHIP", resourceCulture);
            }
        }
        
        public static string STR_RELATIONSHIP_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_RELATIONSHIP_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_RELATIONSHIP_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_RELATIONSHIP_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_RELATIONSHIP_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_RELATIONSHIP_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_RELEVANCE {
            get {
                return ResourceManager.GetString("STR_RELEVANCE", resourceCulture);
            }
        }
        
        public static string STR_REMOVE {
            get {
                return ResourceManager.GetString("STR_REMOVE", resourceCulture);
            }
        }
        
        public static string STR_REMOVE_COLUMN {
            get {
                return ResourceManager.GetString("STR_REMOVE_COLUMN", resourceCulture);
            }
        }
        
        public static string STR_REPLY_ADDRESS {
            get {
                return ResourceManager.GetString("STR_REPLY_ADDRESS", resourceCulture);
            }
        }
        
        public static string STR_REPOSITORIES {
            get {
                return ResourceManager.GetString("STR_REPOSITORIES", resourceCulture);
            }
        }
        
        public static string STR_REPOSITORY {
            get {
                return ResourceManager.GetString("STR_REPOSITORY", resourceCulture);
            }
        }
        
        public static string STR_REPOSITORY_NOT_SPECIFIED {
            get {
                return ResourceManager.GetString("STR_REPOSITORY_NOT_SPECIFIED", resourceCulture);
            }
        }
        
        public static string STR_RESET {
            get {
                return ResourceManager.GetString("STR_RESET", resourceCulture);
            }
        }
        
        public static string STR_RESET_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_RESET_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_RESTORE_DEFAULTS {
            get {
                return ResourceManager.GetString("STR_RESTORE_DEFAULTS", resourceCulture);
            }
        }
        
        public static string STR_RESULTS {
            get {
                return ResourceManager.GetString("STR_RESULTS", resourceCulture);
            }
        }
        
        public static string STR_RESULTS_LIST_SIZE {
            get {
                return ResourceManager.GetString("STR_RESULTS_LIST_SIZE", resourceCulture);
            }
        }
        
        public static string STR_RESULTS_PER_PAGE {
            get {
                return ResourceManager.GetString("STR_RESULTS_PER_PAGE", resourceCulture);
            }
        }
        
        public static string STR_RETENTION_SCHEDULE {
            get {
                return ResourceManager.GetString("STR_RETENTION_SCHEDULE", resourceCulture);
            }
        }
        
        public static string STR_RETRIEVING_SEARCH_RESULTS {
            get {
                return ResourceManager.GetString("STR_RETRIEVING_SEARCH_RESULTS", resourceCulture);
            }
        }
        
        public static string STR_REVIEW_CYCLE {
            get {
                return ResourceManager.GetString("STR_REVIEW_CYCLE", resourceCulture);
            }
        }
        
        public static string STR_REVIEWED_BETWEEN {
            get {
                return ResourceManager.GetString("STR_REVIEWED_BETWEEN", resourceCulture);
            }
        }
        
        public static string STR_ROTATE {
            get {
                return ResourceManager.GetString("STR_ROTATE", resourceCulture);
            }
        }
        
        public static string STR_ROTATE_LEFT {
            get {
                return ResourceManager.GetString("STR_ROTATE_LEFT", resourceCulture);
            }
        }
        
        public static string STR_ROTATE_RIGHT {
            get {
                return ResourceManager.GetString("STR_ROTATE_RIGHT", resourceCulture);
            }
        }
        
        public static string STR_ROW_SELECTED {
            get {
                return ResourceManager.GetString("STR_ROW_SELECTED", resourceCulture);
            }
        }
        
        public static string STR_ROW_UNSELECTED {
            get {
                return ResourceManager.GetString("STR_ROW_UNSELECTED", resourceCulture);
            }
        }
        
        public static string STR_RSS_CONTAINS {
            get {
                return ResourceManager.GetString("STR_RSS_CONTAINS", resourceCulture);
            }
        }
        
        public static string STR_RSS_CREATED_ON {
            get {
                return ResourceManager.GetString("STR_RSS_CREATED_ON", resourceCulture);
            }
        }
        
        public static string STR_RSS_SEARCH_TITLE_FORMATTER {
            get {
                return ResourceManager.GetString("STR_RSS_SEARCH_TITLE_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_SATURDAY_ABBREV {
            get {
                return ResourceManager.GetString("STR_SATURDAY_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_SAVE_PREFS {
            get {
                return ResourceManager.GetString("STR_SAVE_PREFS", resourceCulture);
            }
        }
        
        public static string STR_SEARCH {
            get {
                return ResourceManager.GetString("STR_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_BY_REVIEW_DATE {
            get {
                return ResourceManager.GetString("STR_SEARCH_BY_REVIEW_DATE", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_BY_REVIEW_PERIOD {
            get {
                return ResourceManager.GetString("STR_SEARCH_BY_REVIEW_PERIOD", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_ENGINE_INTERNAL_ERROR {
            get {
                return ResourceManager.GetString("STR_SEARCH_ENGINE_INTERNAL_ERROR", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_FOR_AUTHORITY {
            get {
                return ResourceManager.GetString("STR_SEARCH_FOR_AUTHORITY", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_FOR_CODE {
            get {
                return ResourceManager.GetString("STR_SEARCH_FOR_CODE", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_FOR_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_SEARCH_FOR_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_FOR_EXTENSIONS {
            get {
                return ResourceManager.GetString("STR_SEARCH_FOR_EXTENSIONS", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_FROZEN_REASONS {
            get {
                return ResourceManager.GetString("STR_SEARCH_FROZEN_REASONS", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_HIGHLIGHTING {
            get {
                return ResourceManager.GetString("STR_SEARCH_HIGHLIGHTING", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_OPTIONS {
            get {
                return ResourceManager.GetString("STR_SEARCH_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_PAGE_NO_FEATURE_RIGHT {
            get {
                return ResourceManager.GetString("STR_SEARCH_PAGE_NO_FEATURE_RIGHT", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_PAGES_OCRD1 {
            get {
                return ResourceManager.GetString("STR_SEARCH_PAGES_OCRD1", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_PAGES_OCRD2 {
            get {
                return ResourceManager.GetString("STR_SEARCH_PAGES_OCRD2", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_RESULTS_XML_NO_FIELDS_SET {
            get {
                return ResourceManager.GetString("STR_SEARCH_RESULTS_XML_NO_FIELDS_SET", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_SUBFOLDERS {
            get {
                return ResourceManager.GetString("STR_SEARCH_SUBFOLDERS", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_TERM_INVALID {
            get {
                return ResourceManager.GetString("STR_SEARCH_TERM_INVALID", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_TIMED_OUT {
            get {
                return ResourceManager.GetString("STR_SEARCH_TIMED_OUT", resourceCulture);
            }
        }
        
        public static string STR_SEARCH_UNRECOGNIZED_CHARACTER {
            get {
                return ResourceManager.GetString("STR_SEARCH_UNRECOGNIZED_CHARACTER", resourceCulture);
            }
        }
        
        public static string STR_SEARCHING {
            get {
                return ResourceManager.GetString("STR_SEARCHING", resourceCulture);
            }
        }
        
        public static string STR_SECOND_PHRASE {
            get {
                return ResourceManager.GetString("STR_SECOND_PHRASE", resourceCulture);
            }
        }
        
        public static string STR_SELECT_A_REASON {
            get {
                return ResourceManager.GetString("STR_SELECT_A_REASON", resourceCulture);
            }
        }
        
        public static string STR_SELECT_ALL {
            get {
                return ResourceManager.GetString("STR_SELECT_ALL", resourceCulture);
            }
        }
        
        public static string STR_SELECT_DATE_PLEASE {
            get {
                return ResourceManager.GetString("STR_SELECT_DATE_PLEASE", resourceCulture);
            }
        }
        
        public static string STR_SELECT_LOCATIONS {
            get {
                return ResourceManager.GetString("STR_SELECT_LOCATIONS", resourceCulture);
            }
        }
        
        public static string STR_SELECT_RM_SEARCH {
            get {
                return ResourceManager.GetString("STR_SELECT_RM_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_SELECT_VOLUMES {
            get {
                return ResourceManager.GetString("STR_SELECT_VOLUMES", resourceCulture);
            }
        }
        
        public static string STR_SELECTED {
            get {
                return ResourceManager.GetString("STR_SELECTED", resourceCulture);
            }
        }
        
        public static string STR_SEND {
            get {
                return ResourceManager.GetString("STR_SEND", resourceCulture);
            }
        }
        
        public static string STR_SEND_EMAIL_LINK {
            get {
                return ResourceManager.GetString("STR_SEND_EMAIL_LINK", resourceCulture);
            }
        }
        
        public static string STR_SEND_EMAIL_OF_DOC_FORMATTER {
            get {
                return ResourceManager.GetString("STR_SEND_EMAIL_OF_DOC_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_SENT_DOC {
            get {
                return ResourceManager.GetString("STR_SENT_DOC", resourceCulture);
            }
        }
        
        public static string STR_SENT_DOC_FROM {
            get {
                return ResourceManager.GetString("STR_SENT_DOC_FROM", resourceCulture);
            }
        }
        
        public static string STR_SENTENCES_WORDS {
            get {
                return ResourceManager.GetString("STR_SENTENCES_WORDS", resourceCulture);
            }
        }
        
        public static string STR_SEPTEMBER {
            get {
                return ResourceManager.GetString("STR_SEPTEMBER", resourceCulture);
            }
        }
        
        public static string STR_SERIES {
            get {
                return ResourceManager.GetString("STR_SERIES", resourceCulture);
            }
        }
        
        public static string STR_SERIES_CODE {
            get {
                return ResourceManager.GetString("STR_SERIES_CODE", resourceCulture);
            }
        }
        
        public static string STR_SERIES_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_SERIES_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_SERIES_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_SERIES_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_SERIES_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_SERIES_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_SERVER {
            get {
                return ResourceManager.GetString("STR_SERVER", resourceCulture);
            }
        }
        
        public static string STR_SERVER_NOT_SPECIFIED {
            get {
                return ResourceManager.GetString("STR_SERVER_NOT_SPECIFIED", resourceCulture);
            }
        }
        
        public static string STR_SESSION_TIMEOUT_MSG {
            get {
                return ResourceManager.GetString("STR_SESSION_TIMEOUT_MSG", resourceCulture);
            }
        }
        
        public static string STR_SHARE {
            get {
                return ResourceManager.GetString("STR_SHARE", resourceCulture);
            }
        }
        
        public static string STR_SHORTCUT {
            get {
                return ResourceManager.GetString("STR_SHORTCUT", resourceCulture);
            }
        }
        
        public static string STR_SHORTCUT_TARGET {
            get {
                return ResourceManager.GetString("STR_SHORTCUT_TARGET", resourceCulture);
            }
        }
        
        public static string STR_SHORTCUT_TO {
            get {
                return ResourceManager.GetString("STR_SHORTCUT_TO", resourceCulture);
            }
        }
        
        public static string STR_SHOW {
            get {
                return ResourceManager.GetString("STR_SHOW", resourceCulture);
            }
        }
        
        public static string STR_SHOW_ALL {
            get {
                return ResourceManager.GetString("STR_SHOW_ALL", resourceCulture);
            }
        }
        
        public static string STR_SHOW_ANNOTATIONS {
            get {
                return ResourceManager.GetString("STR_SHOW_ANNOTATIONS", resourceCulture);
            }
        }
        
        public static string STR_SHOW_HISTORY_TEXT {
            get {
                return ResourceManager.GetString("STR_SHOW_HISTORY_TEXT", resourceCulture);
            }
        }
        
        public static string STR_SHOW_IMAGE {
            get {
                return ResourceManager.GetString("STR_SHOW_IMAGE", resourceCulture);
            }
        }
        
        public static string STR_SHOW_IMAGE_BUTTON_TEXT {
            get {
                return ResourceManager.GetString("STR_SHOW_IMAGE_BUTTON_TEXT", resourceCulture);
            }
        }
        
        public static string STR_SHOW_LESS_TEXT {
            get {
                return ResourceManager.GetString("STR_SHOW_LESS_TEXT", resourceCulture);
            }
        }
        
        public static string STR_SHOW_METADATA_TEXT {
            get {
                return ResourceManager.GetString("STR_SHOW_METADATA_TEXT", resourceCulture);
            }
        }
        
        public static string STR_SHOW_MORE_TEXT {
            get {
                return ResourceManager.GetString("STR_SHOW_MORE_TEXT", resourceCulture);
            }
        }
        
        public static string STR_SHOW_TEXT {
            get {
                return ResourceManager.GetString("STR_SHOW_TEXT", resourceCulture);
            }
        }
        
        public static string STR_SHOW_TEXT_BUTTON_TEXT {
            get {
                return ResourceManager.GetString("STR_SHOW_TEXT_BUTTON_TEXT", resourceCulture);
            }
        }
        
        public static string STR_SIZE {
            get {
                return ResourceManager.GetString("STR_SIZE", resourceCulture);
            }
        }
        
        public static string STR_SMTP_PASSWORD_REQUIRED {
            get {
                return ResourceManager.GetString("STR_SMTP_PASSWORD_REQUIRED", resourceCulture);
            }
        }
        
        public static string STR_SMTP_SERVER {
            get {
                return ResourceManager.GetString("STR_SMTP_SERVER", resourceCulture);
            }
        }
        
        public static string STR_SOME {
            get {
                return ResourceManager.GetString("STR_SOME", resourceCulture);
            }
        }
        
        public static string STR_SORT_PROMPT {
            get {
                return ResourceManager.GetString("STR_SORT_PROMPT", resourceCulture);
            }
        }
        
        public static string STR_STAMP {
            get {
                return ResourceManager.GetString("STR_STAMP", resourceCulture);
            }
        }
        
        public static string STR_STICKY_NOTE {
            get {
                return ResourceManager.GetString("STR_STICKY_NOTE", resourceCulture);
            }
        }
        
        public static string STR_STICKY_NOTE_NUMBER {
            get {
                return ResourceManager.GetString("STR_STICKY_NOTE_NUMBER", resourceCulture);
            }
        }
        
        public static string STR_STICKY_NOTE_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_STICKY_NOTE_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_STICKY_NOTE_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_STICKY_NOTE_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_STICKY_NOTE_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_STICKY_NOTE_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_STICKY_NOTES {
            get {
                return ResourceManager.GetString("STR_STICKY_NOTES", resourceCulture);
            }
        }
        
        public static string STR_STREAM {
            get {
                return ResourceManager.GetString("STR_STREAM", resourceCulture);
            }
        }
        
        public static string STR_STREAM_MEDIA_FILE {
            get {
                return ResourceManager.GetString("STR_STREAM_MEDIA_FILE", resourceCulture);
            }
        }
        
        public static string STR_STRIKEOUT {
            get {
                return ResourceManager.GetString("STR_STRIKEOUT", resourceCulture);
            }
        }
        
        public static string STR_STRIKETHROUGH {
            get {
                return ResourceManager.GetString("STR_STRIKETHROUGH", resourceCulture);
            }
        }
        
        public static string STR_SUBMIT {
            get {
                return ResourceManager.GetString("STR_SUBMIT", resourceCulture);
            }
        }
        
        public static string STR_SUNDAY_ABBREV {
            get {
                return ResourceManager.GetString("STR_SUNDAY_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_SUPPLEMENTAL_FIELDS {
            get {
                return ResourceManager.GetString("STR_SUPPLEMENTAL_FIELDS", resourceCulture);
            }
        }
        
        public static string STR_TAG_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_TAG_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_TAGS {
            get {
                return ResourceManager.GetString("STR_TAGS", resourceCulture);
            }
        }
        
        public static string STR_TAGS_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_TAGS_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_TAGS_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_TAGS_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_TEMPLATE {
            get {
                return ResourceManager.GetString("STR_TEMPLATE", resourceCulture);
            }
        }
        
        public static string STR_TEMPLATE_COLOR {
            get {
                return ResourceManager.GetString("STR_TEMPLATE_COLOR", resourceCulture);
            }
        }
        
        public static string STR_TEMPLATE_ID {
            get {
                return ResourceManager.GetString("STR_TEMPLATE_ID", resourceCulture);
            }
        }
        
        public static string STR_TEMPLATE_NAME {
            get {
                return ResourceManager.GetString("STR_TEMPLATE_NAME", resourceCulture);
            }
        }
        
        public static string STR_TEMPLATE_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_TEMPLATE_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_TEMPLATE_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_TEMPLATE_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_TEMPLATES {
            get {
                return ResourceManager.GetString("STR_TEMPLATES", resourceCulture);
            }
        }
        
        public static string STR_TEST_INVALID_EMAIL_ADDR {
            get {
                return ResourceManager.GetString("STR_TEST_INVALID_EMAIL_ADDR", resourceCulture);
            }
        }
        
        public static string STR_TEXT {
            get {
                return ResourceManager.GetString("STR_TEXT", resourceCulture);
            }
        }
        
        public static string STR_TEXT_ADVANCED_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_TEXT_ADVANCED_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_TEXT_NOT_AVAILABLE {
            get {
                return ResourceManager.GetString("STR_TEXT_NOT_AVAILABLE", resourceCulture);
            }
        }
        
        public static string STR_TEXT_RETRIEVAL_FAILED {
            get {
                return ResourceManager.GetString("STR_TEXT_RETRIEVAL_FAILED", resourceCulture);
            }
        }
        
        public static string STR_TEXT_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_TEXT_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_TEXT_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_TEXT_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_TEXT_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_TEXT_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_TEXTBOX {
            get {
                return ResourceManager.GetString("STR_TEXTBOX", resourceCulture);
            }
        }
        
        public static string STR_THROTTLE_EMAIL {
            get {
                return ResourceManager.GetString("STR_THROTTLE_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_THUMBNAILS {
            get {
                return ResourceManager.GetString("STR_THUMBNAILS", resourceCulture);
            }
        }
        
        public static string STR_THURSDAY_ABBREV {
            get {
                return ResourceManager.GetString("STR_THURSDAY_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_TIME {
            get {
                return ResourceManager.GetString("STR_TIME", resourceCulture);
            }
        }
        
        public static string STR_TIME_EVENT {
            get {
                return ResourceManager.GetString("STR_TIME_EVENT", resourceCulture);
            }
        }
        
        public static string STR_TLS {
            get {
                return ResourceManager.GetString("STR_TLS", resourceCulture);
            }
        }
        
        public static string STR_TO {
            get {
                return ResourceManager.GetString("STR_TO", resourceCulture);
            }
        }
        
        public static string STR_TO_EMAIL {
            get {
                return ResourceManager.GetString("STR_TO_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_TOTAL_DOC_SIZE {
            get {
                return ResourceManager.GetString("STR_TOTAL_DOC_SIZE", resourceCulture);
            }
        }
        
        public static string STR_TRANSFER {
            get {
                return ResourceManager.GetString("STR_TRANSFER", resourceCulture);
            }
        }
        
        public static string STR_TRY_ANOTHER {
            get {
                return ResourceManager.GetString("STR_TRY_ANOTHER", resourceCulture);
            }
        }
        
        public static string STR_TUESDAY_ABBREV {
            get {
                return ResourceManager.GetString("STR_TUESDAY_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_TYPE_REPOSITORY_NAME {
            get {
                return ResourceManager.GetString("STR_TYPE_REPOSITORY_NAME", resourceCulture);
            }
        }
        
        public static string STR_UNASSIGNED_FIELDS {
            get {
                return ResourceManager.GetString("STR_UNASSIGNED_FIELDS", resourceCulture);
            }
        }
        
        public static string STR_UNDERLINE {
            get {
                return ResourceManager.GetString("STR_UNDERLINE", resourceCulture);
            }
        }
        
        public static string STR_UNKNOWN {
            get {
                return ResourceManager.GetString("STR_UNKNOWN", resourceCulture);
            }
        }
        
        public static string STR_UPDATE {
            get {
                return ResourceManager.GetString("STR_UPDATE", resourceCulture);
            }
        }
        
        public static string STR_URL {
            get {
                return ResourceManager.GetString("STR_URL", resourceCulture);
            }
        }
        
        public static string STR_USE_CAPTCHA {
            get {
                return ResourceManager.GetString("STR_USE_CAPTCHA", resourceCulture);
            }
        }
        
        public static string STR_USE_FUZZY_SEARCH {
            get {
                return ResourceManager.GetString("STR_USE_FUZZY_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_USE_GEORGIAN_CALENDAR {
            get {
                return ResourceManager.GetString("STR_USE_GEORGIAN_CALENDAR", resourceCulture);
            }
        }
        
        public static string STR_USE_HIJRI_CALENDAR {
            get {
                return ResourceManager.GetString("STR_USE_HIJRI_CALENDAR", resourceCulture);
            }
        }
        
        public static string STR_USE_MODERN_BROWSER_MESSAGE {
            get {
                return ResourceManager.GetString("STR_USE_MODERN_BROWSER_MESSAGE", resourceCulture);
            }
        }
        
        public static string STR_USE_TLS {
            get {
                return ResourceManager.GetString("STR_USE_TLS", resourceCulture);
            }
        }
        
        public static string STR_USE_TLS_CONNECTION {
            get {
                return ResourceManager.GetString("STR_USE_TLS_CONNECTION", resourceCulture);
            }
        }
        
        public static string STR_USERNAME {
            get {
                return ResourceManager.GetString("STR_USERNAME", resourceCulture);
            }
        }
        
        public static string STR_UUID {
            get {
                return ResourceManager.GetString("STR_UUID", resourceCulture);
            }
        }
        
        public static string STR_VALUE_MUST_BE_100_10000 {
            get {
                return ResourceManager.GetString("STR_VALUE_MUST_BE_100_10000", resourceCulture);
            }
        }
        
        public static string STR_VALUE_MUST_BE_NUMBER {
            get {
                return ResourceManager.GetString("STR_VALUE_MUST_BE_NUMBER", resourceCulture);
            }
        }
        
        public static string STR_VERSION_OF_WEBLINK {
            get {
                return ResourceManager.GetString("STR_VERSION_OF_WEBLINK", resourceCulture);
            }
        }
        
        public static string STR_VERSIONED {
            get {
                return ResourceManager.GetString("STR_VERSIONED", resourceCulture);
            }
        }
        
        public static string STR_VIDEO_LINK_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_VIDEO_LINK_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_VIEW_DOCUMENT_OPTIONS {
            get {
                return ResourceManager.GetString("STR_VIEW_DOCUMENT_OPTIONS", resourceCulture);
            }
        }
        
        public static string STR_VIEW_IMAGE {
            get {
                return ResourceManager.GetString("STR_VIEW_IMAGE", resourceCulture);
            }
        }
        
        public static string STR_VIEW_TEXT {
            get {
                return ResourceManager.GetString("STR_VIEW_TEXT", resourceCulture);
            }
        }
        
        public static string STR_VITAL {
            get {
                return ResourceManager.GetString("STR_VITAL", resourceCulture);
            }
        }
        
        public static string STR_VITAL_RECORDS {
            get {
                return ResourceManager.GetString("STR_VITAL_RECORDS", resourceCulture);
            }
        }
        
        public static string STR_VITAL_RECORDS_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_VITAL_RECORDS_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_VITAL_RECORDS_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_VITAL_RECORDS_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_VITAL_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_VITAL_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_VOLUME_ID {
            get {
                return ResourceManager.GetString("STR_VOLUME_ID", resourceCulture);
            }
        }
        
        public static string STR_VOLUME_NAME {
            get {
                return ResourceManager.GetString("STR_VOLUME_NAME", resourceCulture);
            }
        }
        
        public static string STR_WATERMARK {
            get {
                return ResourceManager.GetString("STR_WATERMARK", resourceCulture);
            }
        }
        
        public static string STR_WATERMARK_TEXT {
            get {
                return ResourceManager.GetString("STR_WATERMARK_TEXT", resourceCulture);
            }
        }
        
        public static string STR_WATERMARKS {
            get {
                return ResourceManager.GetString("STR_WATERMARKS", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_BROWSE {
            get {
                return ResourceManager.GetString("STR_WEBLINK_BROWSE", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_COPYRIGHT {
            get {
                return ResourceManager.GetString("STR_WEBLINK_COPYRIGHT", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_EXPORT {
            get {
                return ResourceManager.GetString("STR_WEBLINK_EXPORT", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_LOGIN {
            get {
                return ResourceManager.GetString("STR_WEBLINK_LOGIN", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_SEARCH {
            get {
                return ResourceManager.GetString("STR_WEBLINK_SEARCH", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_WEBLINK_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_WEBLINK_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_WEBLINK_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_SERVICE_PACK_FORMATTER {
            get {
                return ResourceManager.GetString("STR_WEBLINK_SERVICE_PACK_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_WEBLINK_VERSION_FORMATTER {
            get {
                return ResourceManager.GetString("STR_WEBLINK_VERSION_FORMATTER", resourceCulture);
            }
        }
        
        public static string STR_WEDNESDAY_ABBREV {
            get {
                return ResourceManager.GetString("STR_WEDNESDAY_ABBREV", resourceCulture);
            }
        }
        
        public static string STR_WELCOME_TO_OBNEVIO_WEBLINK {
            get {
                return ResourceManager.GetString("STR_WELCOME_TO_OBNEVIO_WEBLINK", resourceCulture);
            }
        }
        
        public static string STR_WIN_AUTH_AUTO {
            get {
                return ResourceManager.GetString("STR_WIN_AUTH_AUTO", resourceCulture);
            }
        }
        
        public static string STR_WIN_AUTH_PROMPT {
            get {
                return ResourceManager.GetString("STR_WIN_AUTH_PROMPT", resourceCulture);
            }
        }
        
        public static string STR_WITHIN {
            get {
                return ResourceManager.GetString("STR_WITHIN", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_FOLDER {
            get {
                return ResourceManager.GetString("STR_WITHIN_FOLDER", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_FOLDER_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_WITHIN_FOLDER_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_FOLDER_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_WITHIN_FOLDER_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_FOLDER_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_WITHIN_FOLDER_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_VOLUME {
            get {
                return ResourceManager.GetString("STR_WITHIN_VOLUME", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_VOLUME_SEARCH_CLOSE_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_WITHIN_VOLUME_SEARCH_CLOSE_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_VOLUME_SEARCH_HELP {
            get {
                return ResourceManager.GetString("STR_WITHIN_VOLUME_SEARCH_HELP", resourceCulture);
            }
        }
        
        public static string STR_WITHIN_VOLUME_SEARCH_HELP_BUTTON_DESCRIPTION {
            get {
                return ResourceManager.GetString("STR_WITHIN_VOLUME_SEARCH_HELP_BUTTON_DESCRIPTION", resourceCulture);
            }
        }
        
        public static string STR_WORDS {
            get {
                return ResourceManager.GetString("STR_WORDS", resourceCulture);
            }
        }
        
        public static string STR_YEAR {
            get {
                return ResourceManager.GetString("STR_YEAR", resourceCulture);
            }
        }
        
        public static string STR_YES {
            get {
                return ResourceManager.GetString("STR_YES", resourceCulture);
            }
        }
        
        public static string STR_YOU_ARE_LOGGED_IN {
            get {
                return ResourceManager.GetString("STR_YOU_ARE_LOGGED_IN", resourceCulture);
            }
        }
        
        public static string STR_YOU_DO_NOT_HAVE_SEARCH_RIGHTS {
            get {
                return ResourceManager.GetString("STR_YOU_DO_NOT_HAVE_SEARCH_RIGHTS", resourceCulture);
            }
        }
        
        public static string STR_YOUR_EMAIL {
            get {
                return ResourceManager.GetString("STR_YOUR_EMAIL", resourceCulture);
            }
        }
        
        public static string STR_YOUR_NAME {
            get {
                return ResourceManager.GetString("STR_YOUR_NAME", resourceCulture);
            }
        }
        
        public static string STR_ZOOM {
            get {
                return ResourceManager.GetString("STR_ZOOM", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_DD_MOBILE_HEADER {
            get {
                return ResourceManager.GetString("STR_ZOOM_DD_MOBILE_HEADER", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_DD_MOBILE_SEPARATOR {
            get {
                return ResourceManager.GetString("STR_ZOOM_DD_MOBILE_SEPARATOR", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_DD_MOBILE_ZOOM_IN {
            get {
                return ResourceManager.GetString("STR_ZOOM_DD_MOBILE_ZOOM_IN", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_DD_MOBILE_ZOOM_MAX {
            get {
                return ResourceManager.GetString("STR_ZOOM_DD_MOBILE_ZOOM_MAX", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_DD_MOBILE_ZOOM_MIN {
            get {
                return ResourceManager.GetString("STR_ZOOM_DD_MOBILE_ZOOM_MIN", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_DD_MOBILE_ZOOM_OUT {
            get {
                return ResourceManager.GetString("STR_ZOOM_DD_MOBILE_ZOOM_OUT", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_IN {
            get {
                return ResourceManager.GetString("STR_ZOOM_IN", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_INCREMENT {
            get {
                return ResourceManager.GetString("STR_ZOOM_INCREMENT", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_OUT {
            get {
                return ResourceManager.GetString("STR_ZOOM_OUT", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_PAGE_FIT {
            get {
                return ResourceManager.GetString("STR_ZOOM_PAGE_FIT", resourceCulture);
            }
        }
        
        public static string STR_ZOOM_WIDTH_FIT {
            get {
                return ResourceManager.GetString("STR_ZOOM_WIDTH_FIT", resourceCulture);
            }
        }
        
        public static string TEXTMODE {
            get {
                return ResourceManager.GetString("TEXTMODE", resourceCulture);
            }
        }
        
        public static string THERE_IS_NO_PAGE_FORMATTER {
            get {
                return ResourceManager.GetString("THERE_IS_NO_PAGE_FORMATTER", resourceCulture);
            }
        }
        
        public static string THIS_COPY_IS_REGISTERED_TO_PROMPT {
            get {
                return ResourceManager.GetString("THIS_COPY_IS_REGISTERED_TO_PROMPT", resourceCulture);
            }
        }
        
        public static string TILE_DATA_SESSION_ERROR_FORMATTER {
            get {
                return ResourceManager.GetString("TILE_DATA_SESSION_ERROR_FORMATTER", resourceCulture);
            }
        }
        
        public static string TILE_DATA_SESSION_ERROR_FORMATTER_THREE {
            get {
                return ResourceManager.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_THREE", resourceCulture);
            }
        }
        
        public static string TILE_DATA_SESSION_ERROR_FORMATTER_TWO {
            get {
                return ResourceManager.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_TWO", resourceCulture);
            }
        }
        
        public static string TOKEN_DATE_TOKENTEXT {
            get {
                return ResourceManager.GetString("TOKEN_DATE_TOKENTEXT", resourceCulture);
            }
        }
        
        public static string TOKEN_DATETIME_TOKENTEXT {
            get {
                return ResourceManager.GetString("TOKEN_DATETIME_TOKENTEXT", resourceCulture);
            }
        }
        
        public static string TOKEN_TIME_TOKENTEXT {
            get {
                return ResourceManager.GetString("TOKEN_TIME_TOKENTEXT", resourceCulture);
            }
        }
        
        public static string TOKEN_USERNAME_TOKENTEXT {
            get {
                return ResourceManager.GetString("TOKEN_USERNAME_TOKENTEXT", resourceCulture);
            }
        }
        
        public static string TOOLBAR_BACKGROUND {
            get {
                return ResourceManager.GetString("TOOLBAR_BACKGROUND", resourceCulture);
            }
        }
        
        public static string UNKNOWN_SENDER_EMAIL {
            get {
                return ResourceManager.GetString("UNKNOWN_SENDER_EMAIL", resourceCulture);
            }
        }
        
        public static string USERNAME_PASSWORD_INCORRECT_MSG {
            get {
                return ResourceManager.GetString("USERNAME_PASSWORD_INCORRECT_MSG", resourceCulture);
            }
        }
        
        public static string WELCOME_HELP_TARGET {
            get {
                return ResourceManager.GetString("WELCOME_HELP_TARGET", resourceCulture);
            }
        }
        
        public static string WELCOME_PAGE_LOGO {
            get {
                return ResourceManager.GetString("WELCOME_PAGE_LOGO", resourceCulture);
            }
        }
    }
}
