/*
 * Keeps one wrapper per open PowerPoint presentation in a static list and tracks which slide
 * wrappers are being edited and shown. The static Load finds or creates the wrapper, using the
 * version tag to mark add-in presentations and to convert ones last saved on a Mac. The slide
 * setters dispose outgoing wrappers unless they are still held elsewhere, and Save stamps version
 * and platform tags. LoadSlide reuses the edit and show wrappers before asking the selected slides
 * cache. HandleSlideDeletes offers to remove multiple-choice results slides whose Uses check
 * rejects the remaining question IDs.
 */
namespace QualeNo {
    using Microsoft.Office.Interop.PowerPoint;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Threading;
    using QualeNo.Slides;
    using QualeNo.Utilities;
    using BelriDex.Dialogs;

    internal class TWPresentation {
        internal const string IGNORE_TAG = "TWIgnore";
        internal const string INFO_TAG = "TWInfo";
        /// <summary>
        /// Names of the presentation-level tags written by Save and read by Load.
        /// </summary>
        internal static string VersionTag = "TPVersion";
        internal static string FullVersionTag = "TPFullVersion";
        internal static string PPTVersionTag = "PPTVersion";
        internal static string OSTag = "TPOS";
        internal static string LastSaveVersion = "TPLastSaveVersion";
        internal static string LastSaveProduct = "TPLastSaveProduct";
        internal static string PresentationGuidTag = "TPPresentationGuid";

        internal static string WasPolledTag = "WasPolled";
        internal static string HasResultsTag = "HasResults";
        public static ControlModule.LastSelectionData lastSelection;

        public TWSelectedSlides selectedSlides = new TWSelectedSlides();

        private TWASlide currentEditSlide;
        private TWASlide currentShowSlide;

        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Shared across all presentations. Load adds entries, and nothing in this class removes
        /// them.
        /// </summary>
        private static List<TWPresentation> presentations = new List<TWPresentation>();
        /// <summary>
        /// Marks a presentation as belonging to the add-in; once it is set, Save writes the version
        /// tags.
        /// </summary>
        protected bool isDraleZaPresentation;
        public Presentation ppPresentation;
        /// <summary>
        /// Current slide for editing.
        /// </summary>
        public TWASlide CurrentEditSlide {
            get {
                return currentEditSlide;
            }
            set {
                // Make sure any intermediary slides are released

                if((currentEditSlide != null) && (value != currentEditSlide) && (currentShowSlide != currentEditSlide)) {
                    int currentEditSlideId = 0;
                    try {
                        // Reading SlideID throws COMException if the slide can no longer be
                        // reached. The ID then stays 0, and the lookup check uses 0.
                        currentEditSlideId = currentEditSlide.PPSlide.SlideID;
                    } catch(COMException ex) {
                        logger.Warn(ex, "Exception occurred while connecting to current edit slide.");
                    }

                    if(!selectedSlides.pollingSlideLookup.ContainsKey(currentEditSlideId)) {
                        currentEditSlide.Dispose();
                    }
                }

                currentEditSlide = value;
                // Assigning the first non-null edit slide marks the presentation and saves the
                // version tags.
                if(!isDraleZaPresentation && currentEditSlide != null) {
                    isDraleZaPresentation = true;
                    Save();
                }
            }
        }

        /// <summary>
        /// Slide slide type being shown
        /// </summary>
        public TWASlide CurrentShowSlide {
            get {
                return currentShowSlide;
            }
            set {
                // Follows the same release rule as the edit slide, with the roles swapped.
                if((currentShowSlide != null) && (value != currentShowSlide) && (currentShowSlide != currentEditSlide)) {
                    int currentShowSlideId = 0;
                    try {
                        currentShowSlideId = currentShowSlide.PPSlide.SlideID;
                    } catch(COMException ex) {
                        logger.Error(ex, "Exception occurred while retrieving current show slide.");
                        currentShowSlideId = 0;
                    }
                    if(!selectedSlides.pollingSlideLookup.ContainsKey(currentShowSlideId)) {
                        currentShowSlide.Dispose();
                    }
                }
                currentShowSlide = value;

                //Debug code to help catch some phantom audiences slides causing errors
                if(currentShowSlide != null && currentShowSlide.PPSlide.SlideIndex == 3) {
                    Thread.Sleep(1);
                }

                // Unlike the edit setter, this marks the presentation even when the new value is
                // null.
                if(!isDraleZaPresentation) {
                    isDraleZaPresentation = true;
                    Save();
                }
            }
        }

        public static TWPresentation Load(Presentation presentation) {
            TWPresentation foundPresentation = null;

            // Matches on the COM object's Equals, not on name or path.
            foreach(TWPresentation twPresentation in presentations) {
                if(twPresentation.ppPresentation.Equals(presentation)) {
                    foundPresentation = twPresentation;
                    break;
                }
            }

            if(foundPresentation == null) {
                foundPresentation = new TWPresentation(presentation);
                presentations.Add(foundPresentation);

                // An existing version tag loads the presentation, including any Mac conversion.
                // Without the tag the presentation is still marked, so both branches leave the
                // flag set. Save is not called here.
                if(!string.IsNullOrEmpty(foundPresentation.ppPresentation.Tags[VersionTag])) {
                    // Start loading it first for quick reference.
                    foundPresentation.Load();
                } else {
                    foundPresentation.isDraleZaPresentation = true;
                }
            }

            return foundPresentation;
        }

        private TWPresentation(Presentation presentation) {
            ppPresentation = presentation;
        }

        private void ConvertFromMac() {
            // Converts every slide that loads as an add-in slide; slides that load as null are
            // skipped.
            foreach(Slide slide in ppPresentation.Slides) {
                var twSlide = LoadSlide(slide);
                if(twSlide != null) {
                    twSlide.ConvertMacSlide();
                }
            }
        }

        public void Load() {
            if(!string.IsNullOrEmpty(ppPresentation.Tags[VersionTag])) {
                // TPVersion is a useful test to tell if this is a DraleZaWebAddin presentation
                isDraleZaPresentation = true;

                // If we were born on a mac.... 
                if(ppPresentation.Tags[OSTag] == ((int)PlatformID.MacOSX).ToString()) {
                    // convert the basestyle of the short answer and numeric response slides
                    try {
                        // Exceptions are logged, and conversion stops at the first slide that
                        // fails, so later slides stay unconverted.
                        ConvertFromMac();
                    } catch(Exception ex) {
                        logger.Warn(ex, "Exception occurred while converting from Mac Slide.");
                    }
                }
            }
        }

        public void Save() {
            // Nothing is written until the presentation has been marked.
            if(isDraleZaPresentation) {
                // If this is a polling presentation, then we write the following vars to the presentation.
                ppPresentation.Tags.Add(VersionTag, "8");
                // GetCallingAssembly reports the assembly of the method that called Save.
                ppPresentation.Tags.Add(FullVersionTag, Assembly.GetCallingAssembly().GetName().Version.ToString());
                // Stored as the numeric PlatformID, the same format Load compares against MacOSX.
                ppPresentation.Tags.Add(OSTag, ((int)Environment.OSVersion.Platform).ToString());
                ppPresentation.Tags.Add(LastSaveVersion, new TPVersion().ToString());
                ppPresentation.Tags.Add(LastSaveProduct, ControlModule.AppLongName);
            }
        }

        internal TWASlide LoadSlide(Slide slide, TPSlideType[] types) {
            TWASlide twSlide = null;

            // Compares by SlideID so that the same wrapper object is returned for the current edit
            // or show slide. If the ID matches but the type filter does not, the result is null
            // and the cache is not consulted. A null types array accepts any type.
            if((currentEditSlide != null) && (slide.SlideID == currentEditSlide.PPSlide.SlideID)) {
                if((types == null) || (types.Contains(currentEditSlide.SlideType))) {
                    twSlide = currentEditSlide;
                }
            } else if((currentShowSlide != null) && (slide.SlideID == currentShowSlide.PPSlide.SlideID)) {
                if((types == null) || (types.Contains(currentShowSlide.SlideType))) {
                    twSlide = currentShowSlide;
                }
            } else {
                // All other slides are resolved by the selected slides cache, using the same
                // filter.
                twSlide = selectedSlides.LoadSlide(slide, types);
            }

            return twSlide;
        }

        internal TWASlide LoadSlide(Slide slide) {
            return LoadSlide(slide, null);
        }

        internal void HandleSlideDeletes() {
            try {
                // This slide might have created results slides which look at this. Lets find out if there are any results dependent on this slide.
                var resultSlides = new List<ResultsSlide>();
                // SortedList keys must be unique, so a second slide with the same question ID
                // throws. The outer catch then logs the error, and no prompt appears.
                var pollingIds = new SortedList<string, string>();

                // First we have to get all of the polling ids in the presentation
                TPSlideType[] multiChoiceSlide = { TPSlideType.MultiChoiceSlide };
                TPSlideType[] multiChoiceResultSlide = { TPSlideType.MultiChoiceResultSlide };

                // PowerPoint slide indexes run from 1 to Count.
                for(int i = 1; i <= ppPresentation.Slides.Count; i++) {
                    // The type filter makes LoadSlide return null for anything that is not a
                    // multi-choice slide, so the cast receives null for those slides.
                    PollingSlide checkMultiChoice = (PollingSlide)LoadSlide(ppPresentation.Slides[i], multiChoiceSlide);

                    // Let's make sure it is really a multi choice slide
                    if(checkMultiChoice != null) {
                        pollingIds.Add(checkMultiChoice.LorvoniaQuestionID, checkMultiChoice.LorvoniaQuestionID);
                    } else {
                        ResultsSlide multiChoiceResult = (ResultsSlide)LoadSlide(ppPresentation.Slides[i], multiChoiceResultSlide);
                        if(multiChoiceResult != null) {
                            resultSlides.Add(multiChoiceResult);
                        }
                    }
                }

                // Now compile our dependent list.
                List<ResultsSlide> deps = new List<ResultsSlide>();
                foreach(ResultsSlide resultSlide in resultSlides) {
                    // Results slides whose Uses check fails against the collected question IDs are
                    // the ones offered for deletion.
                    if(!resultSlide.Uses(pollingIds)) {
                        deps.Add(resultSlide);
                    }
                }

                if(deps.Count > 0) {
                    var messageData = new MessageBoxWindow.PromptData();

                    messageData.Title = ControlModule.AppName;
                    // One dependent slide gets the singular message. More than one uses the
                    // formatted message, with the count as its second argument.
                    if(deps.Count == 1) {
                        messageData.Prompt = Translations.DependentSlideWarningMessage_Single;
                    } else {
                        // adding "" instead of "s" while "s" is not translated
                        messageData.Prompt = string.Format(Translations.DependentSlideWarningMessage, "", deps.Count.ToString());
                    }
                    messageData.MakeYesNo();

                    messageData.ShowDialog();

                    // Delete them if approved.
                    if(messageData.Result == TWMessageBoxResult.Yes) {
                        foreach(ResultsSlide resultSlide in deps) {
                            resultSlide.PPSlide.Delete();
                        }
                    }
                }
            } catch(Exception ex) {
                // Any failure while scanning, prompting or deleting is logged and swallowed.
                logger.Error(ex, "Attempting to show ResultsSlide results");
            }
        }
    }
}
