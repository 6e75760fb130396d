/*
 * Keeps the subject editor's per-tab selections and announces each one to the rest of the
 * application. Each selection setter stores its record and raises its change, fills either the
 * shared DocNamesList or a tree-row set, sets the shared overlay, and publishes a
 * MediaLinksLoadedMessage through the DevExpress Messenger. CurrentTabType republishes the links
 * of whichever tab becomes active. DocNamesList, ShowOverlay and DetailOverlayText are shared by
 * all tabs, so whichever setter ran last decides what they hold. Every selection setter, and the
 * tab switch, ends with UpdateCommands so that command states follow the latest selection.
 */
using Fenvalix.DataService.Wrappers;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using System.Diagnostics.CodeAnalysis;
using Fenvalix.Common;
using DevExpress.Mvvm;
using Colors = System.Windows.Media.Colors;
using Brushes = System.Windows.Media.Brushes;
using Fenvalix.DataService;
using Microsoft.Win32;
using System.Linq.Expressions;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    #region SUBJECT VIEWMODEL
    public partial class SubjectEditorViewModel : Fenvalix.Common.FenvalixPanelViewModel, IInfoGridViewModel
    {

        #region GENERIC LIST PROPERTIES
        /// <summary>
        /// Selection for the communications tab. Every setter in this region follows the same
        /// order: store and raise, point DocNamesList at the record's subjects, publish its media
        /// links, then fall back to the empty-selection overlay and refresh commands.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedCommsItem
        {
            // Returns the stored field directly, so nothing is loaded or computed when the
            // selection is read.
            get { return _SelectedCommsItem; }
            // A set runs in two stages. The guarded block reacts only to a new value, while the
            // null reset and UpdateCommands after it run on every assignment. For example, going
            // from record A to null raises the change, sends null links, clears DocNamesList and
            // shows the overlay. Assigning null a second time skips the raise and the message, but
            // repeats the clear and the refresh.
            set
            {
                // Only a real change republishes media links, so reselecting the same record sends
                // no message.
                if (_SelectedCommsItem != value)
                {
                    // The field is stored before anything is raised or sent, so handlers and
                    // message recipients that read SelectedCommsItem back already get the new
                    // record.
                    _SelectedCommsItem = value;
                    // The property name is passed as a literal string, so renaming the property
                    // without changing this text would leave bindings to it without updates.
                    RaisePropertyChanged("SelectedCommsItem");
                    // The overlay is hidden before DocNamesList changes, so the detail view is
                    // showing when the subjects list is filled.
                    if (_SelectedCommsItem != null)
                    {
                        ShowOverlay = false;
                        // DocNamesList is shared with every other document tab, so picking a
                        // communications record replaces the subjects list even if another tab
                        // filled it last.
                        DocNamesList = _SelectedCommsItem.Subjects;

                    }
                    // A null selection still sends a message, with null links, so listeners are
                    // told the selection is gone rather than being left with the previous record's
                    // links.
                    if (_SelectedCommsItem != null)
                    {
                        // The message is sent whether or not the communications tab is the one on
                        // screen. Its Document context and ReadOnlyMode true are the same for
                        // every setter in this class.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedCommsItem.MediaLinks
                        });
                    }
                    else
                    {
                        // This empty message is sent only inside the change guard. A repeated null
                        // assignment therefore does not send it again.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // This runs outside the change guard, so setting null again still resets
                // DocNamesList, the overlay and its text.
                if (_SelectedCommsItem == null)
                {
                    // Clearing the shared list here also empties subjects that another document
                    // tab put there, because all tabs write to the same DocNamesList.
                    DocNamesList = null;
                    ShowOverlay = true;
                    // Every document tab uses this same wording except the image tab, which has
                    // its own.
                    DetailOverlayText = "No records have been selected.";
                }
                // Commands are refreshed on every set, changed or not, because their enabled state
                // depends on the current selection.
                UpdateCommands();
            }
        }
        /// <summary>
        /// Same pattern as SelectedCommsItem. All these document tabs publish under the COMM editor
        /// context and in read-only mode.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedGenericItem
        {
            // Backs the Generic tab. CurrentTabType reads the field directly when that tab is
            // activated.
            get { return _SelectedGenericItem; }
            set
            {
                // The guard uses !=, so reassigning the current record skips the raise and the
                // media message but still reaches the reset check and UpdateCommands below.
                if (_SelectedGenericItem != value)
                {
                    _SelectedGenericItem = value;
                    RaisePropertyChanged("SelectedGenericItem");
                    if (_SelectedGenericItem != null)
                    {
                        ShowOverlay = false;
                        // Overwrites the shared DocNamesList. Switching back to another tab later
                        // does not restore that tab's subjects, because CurrentTabType only
                        // republishes media links and never sets DocNamesList.
                        DocNamesList = _SelectedGenericItem.Subjects;
                    }
                    if (_SelectedGenericItem != null)
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedGenericItem.MediaLinks
                        });
                    }
                    else
                    {
                        // Recipients get null links here even while another tab is on screen,
                        // because this setter does not check CurrentTabType.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // Runs after the guard, so when the value goes from a record to null this reset
                // follows the change raised above. When the value was already null, it runs on its
                // own.
                if (_SelectedGenericItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }
        /// <summary>
        /// Same pattern as SelectedCommsItem, for the religious tab.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedReligiousItem
        {
            get { return _SelectedReligiousItem; }
            set
            {
                // Selecting a religious record leaves the selections stored for the other tabs
                // untouched, because each tab keeps its own field.
                if (_SelectedReligiousItem != value)
                {
                    _SelectedReligiousItem = value;
                    RaisePropertyChanged("SelectedReligiousItem");
                    if (_SelectedReligiousItem != null)
                    {
                        ShowOverlay = false;
                        // From here on, the subjects list shows this religious record's subjects
                        // until another setter assigns DocNamesList.
                        DocNamesList = _SelectedReligiousItem.Subjects;
                    }
                    if (_SelectedReligiousItem != null)
                    {
                        // This is the same message that CurrentTabType sends for the Religious
                        // tab, so selecting a record and later returning to the tab both give
                        // recipients these links.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            
                            MediaLinks = _SelectedReligiousItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // A null religious selection hides the shared subjects list and shows the overlay,
                // whichever tab last filled that list.
                if (_SelectedReligiousItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }
        /// <summary>
        /// Same pattern as SelectedCommsItem, for the land tab.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedLandItem
        {
            get { return _SelectedLandItem; }
            set
            {
                // The same two-stage flow as the other document setters: a guarded change block,
                // then a reset and a command refresh that run on every assignment.
                if (_SelectedLandItem != value)
                {
                    _SelectedLandItem = value;
                    RaisePropertyChanged("SelectedLandItem");
                    if (_SelectedLandItem != null)
                    {
                        ShowOverlay = false;
                        // The land record's Subjects collection becomes the shared DocNamesList.
                        // If Subjects is null the list is null too, but the overlay stays hidden
                        // because the record itself is not null.
                        DocNamesList = _SelectedLandItem.Subjects;

                    }
                    if (_SelectedLandItem != null)
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedLandItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // The reset is keyed on the land field alone, so it runs even when the land tab is
                // not the visible one.
                if (_SelectedLandItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }
        /// <summary>
        /// Same pattern as SelectedCommsItem, for the news tab.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedNewsItem
        {
            get { return _SelectedNewsItem; }
            set
            {
                // For example, choosing news record N while N is already selected sends nothing
                // and raises nothing; only UpdateCommands runs.
                if (_SelectedNewsItem != value)
                {
                    _SelectedNewsItem = value;
                    RaisePropertyChanged("SelectedNewsItem");
                    if (_SelectedNewsItem != null)
                    {
                        ShowOverlay = false;
                        // The news record's subjects replace the shared list before the media
                        // message goes out below.
                        DocNamesList = _SelectedNewsItem.Subjects;
                    }
                    if (_SelectedNewsItem != null)
                    {
                        // The Document context and read-only flag match every other selection
                        // message, so recipients cannot tell from the context which tab sent it.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = _SelectedNewsItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // The reset for null runs outside the change guard, so assigning null twice leaves
                // the same overlay and empty list both times.
                if (_SelectedNewsItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }
        /// <summary>
        /// Same pattern as SelectedCommsItem. CurrentTabType reads this field for the BIOGRAPHY
        /// tab.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedBusinessItem
        {
            get { return _SelectedBusinessItem; }
            set
            {
                // Changes to the business selection are what CurrentTabType republishes for the
                // BIOGRAPHY tab.
                if (_SelectedBusinessItem != value)
                {
                    _SelectedBusinessItem = value;
                    RaisePropertyChanged("SelectedBusinessItem");
                    if (_SelectedBusinessItem != null)
                    {
                        ShowOverlay = false;

                        // Overwrites the shared DocNamesList with the business record's subjects,
                        // as every document setter does.
                        DocNamesList = _SelectedBusinessItem.Subjects;

                    }
                    // Sent even when BIOGRAPHY is not the active tab, so recipients may receive
                    // business links while another tab is showing.
                    if (_SelectedBusinessItem != null)
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedBusinessItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // A null business selection clears the shared subjects list and sets the general
                // "No records have been selected." wording.
                if (_SelectedBusinessItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }
        /// <summary>
        /// Same pattern as SelectedCommsItem, for the historic tab.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedHistItem
        {
            get { return _SelectedHistItem; }
            set
            {
                // Follows the same guard as the other document setters, so only a different
                // historical record reaches the raise and the message.
                if (_SelectedHistItem != value)
                {
                    _SelectedHistItem = value;
                    RaisePropertyChanged("SelectedHistItem");
                    if (_SelectedHistItem != null)
                    {
                        ShowOverlay = false;

                        // The historical record's subjects become the shared list shown in the
                        // detail area.
                        DocNamesList = _SelectedHistItem.Subjects;


                    }
                    // The non-null and null cases differ only in the MediaLinks value; context and
                    // read-only mode are the same in both.
                    if (_SelectedHistItem != null)
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedHistItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // This reset also hides whatever subjects another tab loaded, because DocNamesList
                // is shared.
                if (_SelectedHistItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }
        /// <summary>
        /// Same pattern as SelectedCommsItem, for the other-records tab.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedOtherItem
        {
            get { return _SelectedOtherItem; }
            set
            {
                // The other-records selection uses the same guarded flow as every document tab.
                if (_SelectedOtherItem != value)
                {
                    _SelectedOtherItem = value;
                    RaisePropertyChanged("SelectedOtherItem");
                    if (_SelectedOtherItem != null)
                    {
                        ShowOverlay = false;
                        // Hides the overlay first, then fills the shared subjects list from this
                        // record.
                        DocNamesList = _SelectedOtherItem.Subjects;
                    }
                    if (_SelectedOtherItem != null)
                    {
                        // No case in CurrentTabType reads this selection, so its links are
                        // published only from this setter.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedOtherItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // A null selection brings back the overlay with the general wording used by the
                // document tabs.
                if (_SelectedOtherItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }
        /// <summary>
        /// Image selection. Unlike the other document setters, this one has no change guard.
        /// </summary>
        public Fenvalix.DataService.Wrappers.SubjectDocDataModelVM SelectedImageItem
        {
            get { return _SelectedImageItem; }
            set
            {
                // Because there is no guard, every set raises the change and republishes media
                // links, even when the value is unchanged.
                _SelectedImageItem = value;
                // Raised on every assignment, so bindings to SelectedImageItem update even when
                // the same record is assigned again.
                RaisePropertyChanged("SelectedImageItem");
                // With a record selected, the shared list is filled from its subjects, as in the
                // guarded setters.
                if (_SelectedImageItem != null)
                {
                    ShowOverlay = false;
                    DocNamesList = _SelectedImageItem.Subjects;
                }
                if (_SelectedImageItem != null)
                {
                    // This message goes out on every non-null assignment, including repeats of the
                    // same image record.
                    Messenger.Default.Send(new MediaLinksLoadedMessage()
                    {
                        EditorContext = EEditorContext.Document,
                        ReadOnlyMode = true,

                        MediaLinks = _SelectedImageItem.MediaLinks
                    });
                }
                else
                {
                    // Every null assignment, repeated or not, sends null links, unlike the guarded
                    // setters.
                    Messenger.Default.Send(new MediaLinksLoadedMessage()
                    {
                        EditorContext = EEditorContext.Document,
                        ReadOnlyMode = true,
                        MediaLinks = null
                    });
                }
                // As in the other setters, this null check follows the message, so the overlay is
                // reset after recipients have been told.
                if (_SelectedImageItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    // The image tab gets its own empty-selection wording.
                    DetailOverlayText = "No image records have been selected.";
                }
                // Always refreshes commands, as every selection setter does.
                UpdateCommands();
            }
        }
        
        #endregion
        /// <summary>
        /// Event selection. It fills EventItemsSet from the record's tree and asks for the asserted
        /// trees to be refreshed. It leaves DocNamesList untouched.
        /// </summary>
        public Fenvalix.DataService.Wrappers.AssertedTargetModelVM SelectedEventItem
        {
            get { return _SelectedEventItem; }
            set
            {
                if (_SelectedEventItem != value)
                {
                    // The field is set before the tree rows are loaded, so anything reacting to
                    // EventItemsSet can already read the new event.
                    _SelectedEventItem = value;

                    // Reset first so the previous event's tree rows never stay bound. If the new
                    // event is null, this empty collection remains.
                    EventItemsSet = new ObservableCollection<Fenvalix.DataService.Wrappers.TreeGridRecordVM>();
                    // For example, an event whose TreeRecord has three rows hides the overlay,
                    // binds those rows, sends one refresh request for Events, raises the change,
                    // then sends the event's media links. If TreeRecord has no rows, the same
                    // steps run without the refresh request.
                    if (_SelectedEventItem != null)
                    {
                        // Hidden before the tree is loaded. The null check after the guard shows
                        // it again when no event is selected.
                        ShowOverlay = false;
                        // TreeRecord may be null, and then EventItemsSet ends up null rather than
                        // empty. The checks below handle both cases.
                        EventItemsSet = _SelectedEventItem.TreeRecord;
                        // The check is needed because TreeRecord can put null into EventItemsSet,
                        // and reading Count on null would throw.
                        if (EventItemsSet != null)
                        {
                            // The refresh request goes out only when the event actually has tree
                            // rows; an empty or null tree sends nothing.
                            if (EventItemsSet.Count > 0)
                            {
                                // The request names the Events target class and the Subjects
                                // screen type.
                                Messenger.Default.Send(new RefreshAssertedTreesMessage()
                                {
                                    TargetClass = EAssertedTargetClass.Events,
                                    ScreenTypes = EClzScreenTypes.Subjects
                                });
                            }
                        }
                    }
                    // The change is raised after EventItemsSet is filled, so handlers of
                    // SelectedEventItem already see the new rows.
                    RaisePropertyChanged("SelectedEventItem");
                    // The media message follows the property change, so at that point the rows,
                    // the overlay and the change notification are all in place.
                    if (_SelectedEventItem != null)
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = _SelectedEventItem.MediaLinks
                        });
                    }
                    else
                    {
                        // Clearing the event selection sends null links, just as the document
                        // setters do.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // Outside the guard, as in the document setters. Only the overlay is reset,
                // because events do not drive DocNamesList.
                if (_SelectedEventItem == null)
                {
                    // Only the overlay and its text change here. EventItemsSet keeps the empty
                    // collection assigned above, and DocNamesList keeps whatever a document tab
                    // last put in it.
                    ShowOverlay = true;
                    DetailOverlayText = "No events have been selected.";
                }
                // Refreshes commands on every assignment, including repeats of the same event.
                UpdateCommands();
            }
        }
        /// <summary>
        /// Family selection. Same flow as SelectedEventItem, but with the FAMILY target class.
        /// </summary>
        public Fenvalix.DataService.Wrappers.AssertedTargetModelVM SelectedFamilyItem
        {
            get { return _SelectedFamilyItem; }
            set
            {
                if (_SelectedFamilyItem != value)
                {
                    // Stored first, as in the event setter, so later steps read the new family.
                    _SelectedFamilyItem = value;

                    // Reset to empty before assigning, so a null family or a null TreeRecord never
                    // leaves the previous family's rows bound.
                    FamilyItemsSet = new ObservableCollection<Fenvalix.DataService.Wrappers.TreeGridRecordVM>();
                    if (_SelectedFamilyItem != null)
                    {
                        // TreeRecord may be null, and the check below then skips the refresh
                        // request.
                        FamilyItemsSet = _SelectedFamilyItem.TreeRecord;
                        if (FamilyItemsSet != null)
                        {
                            // A family with no tree rows sends no refresh request, but still
                            // raises its change and publishes its media links.
                            if (FamilyItemsSet.Count > 0)
                            {
                                // The request names the Families target class and the Subjects
                                // screen type.
                                Messenger.Default.Send(new RefreshAssertedTreesMessage()
                                {
                                    TargetClass = EAssertedTargetClass.Families,
                                    ScreenTypes = EClzScreenTypes.Subjects
                                });
                            }
                        }
                    }
                    // Raised after the tree rows are assigned but before the overlay is hidden,
                    // which is a different order from the event setter.
                    RaisePropertyChanged("SelectedFamilyItem");
                    if (_SelectedFamilyItem != null)
                    {
                        // Here the overlay is hidden together with the media publish, after the
                        // change is raised, rather than before the tree is loaded.
                        ShowOverlay = false;
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = _SelectedFamilyItem.MediaLinks
                        });
                    }
                    else
                    {
                        // A change to null tells recipients there are no links, before the overlay
                        // is reset below.
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                }
                // Only the overlay is reset; FamilyItemsSet keeps the empty collection assigned
                // inside the guard.
                if (_SelectedFamilyItem == null)
                {
                    ShowOverlay = true;
                    DetailOverlayText = "No families have been selected.";
                }
                // Runs on every assignment, changed or not.
                UpdateCommands();
            }
        }
        /// <summary>
        /// Group selection. It loads the group's tree rows the same way as families.
        /// </summary>
        public Fenvalix.DataService.Wrappers.AssertedTargetModelVM SelectedGroupItem
        {
            get { return _SelectedGroupItem; }
            set
            {
                if (_SelectedGroupItem != value)
                {
                    // Stored before the tree rows are replaced, as in the event and family
                    // setters.
                    _SelectedGroupItem = value;

                    // Starts from an empty collection, so a null group or a null TreeRecord never
                    // leaves the previous group's rows bound.
                    GroupItemsSet = new ObservableCollection<Fenvalix.DataService.Wrappers.TreeGridRecordVM>();
                    if (_SelectedGroupItem != null)
                    {
                        // Hidden before the tree rows are loaded, as in the event setter.
                        ShowOverlay = false;
                        GroupItemsSet = _SelectedGroupItem.TreeRecord;
                        if (GroupItemsSet != null)
                        {
                            if (GroupItemsSet.Count > 0)
                            {
                                // Sent only when the group's tree has at least one row.
                                Messenger.Default.Send(new RefreshAssertedTreesMessage()
                                {
                                    TargetClass = EAssertedTargetClass.Families,
                                    ScreenTypes = EClzScreenTypes.Subjects
                                });
                            }
                        }
                    }
                    // Raised after the rows are in place, so handlers see the new GroupItemsSet.
                    RaisePropertyChanged("SelectedGroupItem");
                    // Groups never publish media links; every change sends null.
                    Messenger.Default.Send(new MediaLinksLoadedMessage()
                    {
                        EditorContext = EEditorContext.Document,
                        ReadOnlyMode = true,
                        MediaLinks = null
                    });
                }
                // The overlay is reset outside the change guard, as in the other setters.
                if (_SelectedGroupItem == null)
                {
                    // Only the overlay changes; GroupItemsSet stays as the empty collection set
                    // inside the guard.
                    ShowOverlay = true;
                    DetailOverlayText = "No groups have been selected.";
                }
                // Refreshes commands on every assignment.
                UpdateCommands();
            }
        }
        /// <summary>
        /// Link selection. There is no change guard, so every set raises the change and refreshes
        /// commands.
        /// </summary>
        public Fenvalix.DataService.Wrappers.EXTERNALSYNCVM SelectedLinkItem
        {
            get { return _SelectedLinkItem; }
            set
            {
                // Links have no detail view, so the overlay is shown in both branches; only its
                // text tells a selected link from no selection.
                _SelectedLinkItem = value;
                // Sends no media message at all, so recipients keep whatever links another setter
                // or tab last published.
                if (_SelectedLinkItem != null)
                {
                    // A selected link still shows the overlay, with wording that says no more
                    // details exist.
                    ShowOverlay = true;
                    // Selecting a link leaves DocNamesList and the tree-row sets unchanged; only
                    // the overlay text tells the user that a link is selected.
                    DetailOverlayText = "No additional details are available.";
                }
                else
                {
                    ShowOverlay = true;
                    // A null link gets its own wording, distinct from the document and event
                    // messages.
                    DetailOverlayText = "No links have been selected.";
                }

                // Raised after the overlay is set, so bindings that react to the selection see the
                // final overlay text.
                RaisePropertyChanged("SelectedLinkItem");
                // Commands are refreshed even when the same link is assigned again.
                UpdateCommands();
            }
        }


        /// <summary>
        /// Plain notifying flag; setting it always raises, even with the same value.
        /// </summary>
        public bool MaintainScrollbarPosition
        {
            // Backing field for the flag; nothing else in this class reads or writes it.
            get { return _maintainScrollbarPosition; }
            set
            {
                _maintainScrollbarPosition = value;
                // Raised on every assignment, including one that does not change the value.
                RaisePropertyChanged("MaintainScrollbarPosition");
            }
        }

        /// <summary>
        /// Column layout for the main grid. Replacing the collection raises a change; editing its
        /// items does not.
        /// </summary>
        public ObservableCollection<Fenvalix.Common.MainGridColumnSettings> ColumnSettings
        {
            // Returns the stored collection; it may be null if null was assigned.
            get { return _ColSettings; }
            set
            {
                _ColSettings = value;
                // Bindings receive a change only when a new collection is assigned. Adding,
                // removing or editing items relies on the collection's own notifications.
                RaisePropertyChanged("ColumnSettings");
            }
        }
        /// <summary>
        /// Separate column layouts per record type, so each tab's grid keeps its own columns.
        /// </summary>
        public ObservableCollection<Fenvalix.Common.MainGridColumnSettings> CensusColumnSettings
        {
            // Returns the census layout collection, kept apart from the main grid's
            // ColumnSettings.
            get { return _CensusColumnSettings; }
            set
            {
                _CensusColumnSettings = value;
                RaisePropertyChanged("CensusColumnSettings");
            }
        }
        /// <summary>
        /// Same plain setter as CensusColumnSettings: any assignment, including null or the same
        /// collection, raises the change.
        /// </summary>
        public ObservableCollection<Fenvalix.Common.MainGridColumnSettings> DirRegColumnSettings
        {
            get { return _DirRegColumnSettings; }
            set
            {
                _DirRegColumnSettings = value;
                RaisePropertyChanged("DirRegColumnSettings");
            }
        }
        /// <summary>
        /// Same plain setter, for the Civil layout; assigning it does not change the other layouts.
        /// </summary>
        public ObservableCollection<Fenvalix.Common.MainGridColumnSettings> CivilColumnSettings
        {
            get { return _CivilColumnSettings; }
            set
            {
                _CivilColumnSettings = value;
                RaisePropertyChanged("CivilColumnSettings");
            }
        }
        /// <summary>
        /// Active tab. Switching tabs shows or hides the document buttons and republishes the media
        /// links for that tab's own selection, so the media view follows the visible tab rather
        /// than the last record picked.
        /// </summary>
        public Fenvalix.Common.EChildListTabType CurrentTabType
        {
            get { return _CurrentTabType; }
            set
            {
                // The new tab is stored before the switch, so code triggered by
                // ShowDocumentButtons or by the messages already reads the new tab, although its
                // change is raised only afterwards. A value that matches no case leaves
                // ShowDocumentButtons as it was and sends no message.
                _CurrentTabType = value;
                // No change guard. Setting the same tab again republishes its media links and
                // refreshes the detail panel and commands.
                switch (_CurrentTabType)
                {
                    // For example, switching to Generic with a generic record selected sets
                    // ShowDocumentButtons true and sends that record's links. With no generic
                    // record selected it sends null, so recipients do not keep the previous tab's
                    // links.
                    case EChildListTabType.Generic:
                        // The document tabs show the document buttons. EVENT, FAMILIES, GROUPS and
                        // LINKS hide them.
                        ShowDocumentButtons = true;

                        // Every case reads the backing field rather than the property, so none of
                        // the selection setters' logic (overlay, DocNamesList, commands) runs
                        // during a tab switch.
                        if (_SelectedGenericItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedGenericItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Same shape as the GENERIC case, using the census selection.
                    case EChildListTabType.Censuses:
                        
                    // Reads the census field directly, so switching to Censuses sends only the
                    // media message and never touches the overlay or DocNamesList.
                    ShowDocumentButtons = true;
                    if (_SelectedCensusItem != null)
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedCensusItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                    break;
                    // Same shape as the GENERIC case, using the DirReg selection.
                    case EChildListTabType.Directories:
                        // Same pattern for Directories: document buttons shown, then the DirReg
                        // selection's links or null.
                        ShowDocumentButtons = true;
                        if (_SelectedDirRegItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedDirRegItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Same shape as the GENERIC case, using the civil selection.
                    case EChildListTabType.Civil:
                        // Same pattern for Civil, reading the civil selection field.
                        ShowDocumentButtons = true;
                        if (_SelectedCivilItem != null)
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,

                            MediaLinks = _SelectedCivilItem.MediaLinks
                        });
                    }
                    else
                    {
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                    }
                    break;
                    // Republishes the religious selection's links, matching what
                    // SelectedReligiousItem sent when that record was picked.
                    case EChildListTabType.Religious:
                        ShowDocumentButtons = true;
                        if (_SelectedReligiousItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedReligiousItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Republishes the land selection's links, or null if no land record is
                    // selected.
                    case EChildListTabType.Land:
                        ShowDocumentButtons = true;
                        if (_SelectedLandItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedLandItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Republishes the news selection's links, or null when there is none.
                    case EChildListTabType.News:
                        ShowDocumentButtons = true;
                        if (_SelectedNewsItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedNewsItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // The BIOGRAPHY tab publishes the media links of the business selection.
                    case EChildListTabType.BIOGRAPHY:
                        // BIOGRAPHY shows the document buttons like the other document tabs.
                        ShowDocumentButtons = true;
                        if (_SelectedBusinessItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedBusinessItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Republishes the historical selection's links, or null.
                    case EChildListTabType.Historical:
                        ShowDocumentButtons = true;
                        if (_SelectedHistItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedHistItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Republishes the communications selection's links, or null.
                    case EChildListTabType.Communications:
                        ShowDocumentButtons = true;
                        if (_SelectedCommsItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedCommsItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Republishes the image selection's links, or null if no image record is
                    // selected.
                    case EChildListTabType.Images:
                        ShowDocumentButtons = true;
                        if (_SelectedImageItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,

                                MediaLinks = _SelectedImageItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Event and family tabs hide the document buttons but still publish their
                    // selection's media links.
                    case EChildListTabType.Events:
                        // Hides the document buttons, then sends the selected event's links so the
                        // media view matches the event tab.
                        ShowDocumentButtons = false;
                        if (_SelectedEventItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = _SelectedEventItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Hides the document buttons, then sends the selected family's links or null.
                    case EChildListTabType.Family:
                        ShowDocumentButtons = false;
                        if (_SelectedFamilyItem != null)
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = _SelectedFamilyItem.MediaLinks
                            });
                        }
                        else
                        {
                            Messenger.Default.Send(new MediaLinksLoadedMessage()
                            {
                                EditorContext = EEditorContext.Document,
                                ReadOnlyMode = true,
                                MediaLinks = null
                            });
                        }
                        break;
                    // Groups and links always publish null, matching their setters, which never
                    // send links either.
                    case EChildListTabType.Groups:
                        // Hides the document buttons and sends null without reading the group
                        // selection.
                        ShowDocumentButtons = false;
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                        break;
                    // Hides the document buttons and sends null; the link selection is not read.
                    case EChildListTabType.Links:
                        ShowDocumentButtons = false;
                        Messenger.Default.Send(new MediaLinksLoadedMessage()
                        {
                            EditorContext = EEditorContext.Document,
                            ReadOnlyMode = true,
                            MediaLinks = null
                        });
                        break;
                    // TOPICS sends no media message, so the media view keeps whatever the previous
                    // tab last published.
                    case EChildListTabType.TOPICS:
                        // Topics shows the document buttons even though it publishes no links.
                        ShowDocumentButtons = true;
                        break;

                }
                // The change is raised only after the media message has gone out and
                // ShowDocumentButtons is set.
                RaisePropertyChanged("CurrentTabType");
                // The detail panel and commands are updated last, once the tab and its media state
                // are in place.
                UpdateDocDetailsPanel();
                // Runs on every tab assignment, including one that sets the current tab again.
                UpdateCommands();
            }
        }
    }
    #endregion
}
