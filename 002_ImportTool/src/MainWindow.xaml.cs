/*
 * Main window that loads a dropped .csv of time-clock rows, parses it into records, and has
 * EllaniaDB fill the matching database rows when Start is pressed. The database path is read from
 * and saved to the program's config by ConfigTool. All messages, including those from EllaniaDB on
 * its worker thread, go through messageEventHandler. That handler writes them to MyLogger and,
 * except debug messages, to the on-screen list bound to logStrings.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using ATools;
using System.Reflection;
using Microsoft.Win32;
using System.Data.OleDb;

namespace ImportTool
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, ITypedMessagingObject
    {

        
        MyLogger logger;
        private ObservableCollection<string> logStrings;
        private string connstr;
        /// <summary>
        /// Rebuilt by each drop, each entry holding code, date text, start and end in the order
        /// EllaniaDB reads them.
        /// </summary>
        List<string[]> records;
        ConfigTool conf;

        public MainWindow()
        {
            InitializeComponent();
            logger = new MyLogger(true);
            logStrings = new ObservableCollection<string>();
            ICLog.ItemsSource = logStrings;


            // Subscribed before the first OnMessage, so the version line is not lost.
            Message += messageEventHandler;
           
            OnMessage("Έκδοση: " + Assembly.GetExecutingAssembly().GetName().Version.ToString(), MessageEventArgs.MessageTypes.information);
            conf = new ConfigTool(AppDomain.CurrentDomain.BaseDirectory+"ImportTool.exe");
            connstr = conf.getSetting("DBString");

            // null means the setting could not be read, while an empty string means no database
            // has been chosen yet.
            if(connstr == null)
            {
                OnMessage("Σφάλμα: Πρόβλημα φόρτωσης ρυθμίσεων.", MessageEventArgs.MessageTypes.warning);
            }
            else if (connstr=="")
            {
                OnMessage("Δεν έχετε ορίσει την διαδρομή βάσης δεδομένων. Επιλέξτε βάση από το μενού [Ρυθμίσεις].", MessageEventArgs.MessageTypes.warning);
            }
            else
            {
                if(checkConnection())
                {
                    OnMessage("Αποθέστε το αρχείο .csv για εισαγωγή (Σύρε και άφησε).", MessageEventArgs.MessageTypes.information);
                }
            }

        }

        /// <summary>
        /// The chosen .accdb path is used directly as the value for EllaniaDB and is stored under
        /// DBString. Cancelling the dialog leaves FileName empty, which is treated as a cancel.
        /// </summary>
        void DBStringMI_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new OpenFileDialog();
            dialog.Title = "Επιλογή βάσης...";
            dialog.Multiselect = false;
            dialog.Filter = "Βάσεις δεδομένων|*.accdb";

            dialog.ShowDialog();

            if (dialog.FileName != String.Empty)
            {
                connstr = dialog.FileName;
                conf.storeSetting("DBString", connstr);

                checkConnection();
            }
            else
            {
                OnMessage("Ακύρωση αλλαγής βάσης.", MessageEventArgs.MessageTypes.information);
            }
        }

        void ExitMI_Click(object sender, RoutedEventArgs e)
        {
            Application.Current.Shutdown();
        }

        /// <summary>
        /// Success only means that constructing EllaniaDB threw nothing.
        /// </summary>
        private bool checkConnection()
        {
            
            bool connectionSuccess = true;

            try
            {
                var db = new EllaniaDB(connstr);
                OnMessage("Σύνδεση με βάση επιτυχής.", MessageEventArgs.MessageTypes.information);
            }
            catch(Exception e)
            {
                OnMessage("Σφάλμα κατά σύνδεση: " + e.Message, MessageEventArgs.MessageTypes.warning);
                connectionSuccess = false;
            }

            
            return connectionSuccess;
        }

        /// <summary>
        /// The button is not enabled again here. Only a later drop with records turns it back on,
        /// which keeps the same records from being sent twice.
        /// </summary>
        async void StartBT_Click(object sender, RoutedEventArgs e)
        {
            StartBT.IsEnabled = false;
            int recordsAffected = await updateRecordsAsync();
            OnMessage("Εισήχθηκαν "+ recordsAffected + " εγγραφές.", MessageEventArgs.MessageTypes.information);

        }

        void AboutMI_Click(object sender, RoutedEventArgs e)
        {
            AboutBox about = new AboutBox();

            about.ShowDialog();
        }

        void Window_Drop(object sender, DragEventArgs e)
        {
            // Disabled first, so a failed or empty drop leaves nothing to start.
            StartBT.IsEnabled = false;
            var file = getDraggedFile(e);
            string[] rows = null;

            if (file != null)
            {
                try
                {
                    FileTool csv = new FileTool(file);
                    rows = csv.fileToArray();
                }
                catch(Exception ex)
                {
                    OnMessage("Σφάλμα κατά το άνοιγμα αρχείου: "+ex.Message, MessageEventArgs.MessageTypes.warning);
                }
                
            }

            if(rows != null)
            {
                loadRecords(rows);

                // A non-empty load clears the previous log before announcing the new count.
                if(records.Count > 0)
                {
                    logStrings.Clear();
                    OnMessage("Βρέθηκαν "+records.Count+" εγγραφές. Πατήστε έναρξη για καταχώρηση.", MessageEventArgs.MessageTypes.information);
                    StartBT.IsEnabled = true;
                }
                else
                {
                    OnMessage("Δεν βρέθηκαν εγγραφές.", MessageEventArgs.MessageTypes.warning);
                }
            }

        }

        /// <summary>
        /// A row is kept only if its first cell parses as an int, which drops header lines. After
        /// removing blank cells, it must have exactly 7 or 8 cells. The earliest and latest dates
        /// found are reported once at the end.
        /// </summary>
        private void loadRecords(String[] data)
        {
            long oldestDate = 0;
            long latestDate = 0;

            records = new List<string[]>();

            foreach (String row in data)
            {
                var cells = row.Split(';');
                if (cells.Length > 0)
                {
                    if (int.TryParse(cells[0], out _))
                    {
                        // Dropping blank cells shifts later cells left, so the indexes used below
                        // count only the non-blank ones.
                        ArrayList realCells = new ArrayList();

                        
                        foreach (var cell in cells)
                        {
                            if (cell.Trim() != "")
                            {
                                realCells.Add(cell);
                            }
                        }
                        //0 - KODIKOS
                        //1 - Περιγραφή
                        //2 - ΗΜΝΙΑ - ωρα
                        //3 - Έναρξη
                        //4 - Λήξη
                        //5 - Διαφορά
                        //6 - Πίστωση

                        if (realCells.Count == 8 || realCells.Count == 7)
                        {

                            // Text before the first comma is ignored. The part after it is read as
                            // day/month/year; a row whose date does not read so is skipped.
                            string dateText;
                            DateTime realDate;
                            try
                            {
                                var DateHorologismou = realCells[2].ToString().Split(',');
                                dateText = DateHorologismou[1].Trim();

                                var splitDate = dateText.Split('/');

                                realDate = new DateTime(int.Parse(splitDate[2]), int.Parse(splitDate[1]), int.Parse(splitDate[0]));
                            }
                            catch (Exception)
                            {
                                continue;
                            }

                            // 0 marks that no date has been seen yet, since any parsed date has
                            // positive Ticks.
                            if (oldestDate == 0)
                            {
                                oldestDate = realDate.Ticks;
                                latestDate = realDate.Ticks;
                            }
                            else
                            {
                                if (realDate.Ticks < oldestDate)
                                {
                                    oldestDate = realDate.Ticks;
                                }
                                if (realDate.Ticks > latestDate)
                                {
                                    latestDate = realDate.Ticks;
                                }
                            }

                            // Keeps the date as the trimmed text, not realDate, because EllaniaDB
                            // formats it itself.
                            string[] record = { realCells[0].ToString(), dateText, realCells[3].ToString(), realCells[4].ToString() };

                            records.Add(record);
                        }
                    }
                }
                
            }
            
            if(oldestDate != 0)
            {
                OnMessage("Βρέθηκαν εγγραφές από " + (new DateTime(oldestDate)).ToShortDateString() + " έως " + (new DateTime(latestDate)).ToShortDateString() + ".", MessageEventArgs.MessageTypes.information);
            }
            
        }

        private int insertRecords()
        {
            int recordsAffected = 0;
            try
            {
                var db = new EllaniaDB(connstr);
                recordsAffected = db.insertMulti(records);
            }
            catch (Exception e)
            {
                OnMessage("Σφάλμα κατά την εισαγωγή: " + e.Message, MessageEventArgs.MessageTypes.warning);
            }

            return recordsAffected;
        }

        /// <summary>
        /// Any exception from updateMulti comes back through the await inside the try, so it is
        /// logged as a warning and 0 is returned.
        /// </summary>
        private async Task<int> updateRecordsAsync()
        {
            int recordsAffected = 0;
            try
            {
                var tdb = new EllaniaDB(connstr);

                // The handler is added so that messages raised inside updateMulti reach the window
                // log while it runs on the thread pool.
                tdb.Message += messageEventHandler;

                return await Task.Run(() => tdb.updateMulti(records));
            }
            catch (Exception e)
            {
                OnMessage("Σφάλμα κατά την ενημέρωση: " + e.Message, MessageEventArgs.MessageTypes.warning);
            }

            return recordsAffected;
        }

        void Window_DragEnter(object sender, DragEventArgs e)
        {
            // The result is discarded, and the call only shows the warnings early, while the file
            // is still being dragged.
            getDraggedFile(e);
        }

        private string getDraggedFile(DragEventArgs e)
        {
            string output = null;

            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);

                // Exactly one file is accepted, and its extension must compare equal to ".csv".
                if (files.Length > 1)
                {
                    OnMessage("Αποτυχία: Παρακαλώ αποθέστε μόνο ένα αρχείο .csv", MessageEventArgs.MessageTypes.warning);
                }
                else
                {
                    FileTool check = new FileTool(files[0]);
                    if (check.getExtention() == ".csv")
                    {
                        output = files[0];
                    }
                    else
                    {
                        OnMessage("Αποτυχία: Μη συμβατό αρχείο. Αποθέστε μόνο ένα αρχείο .csv", MessageEventArgs.MessageTypes.warning);
                    }

                }
            }


            return output;
        }

        public void messageEventHandler(object sender, MessageEventArgs e)
        {
            bool showInWindow = true;

            string preMessage = " > ";
            // Debug messages, such as the SQL text, are only written to the log file. Warnings get
            // the " [!] " prefix in both the log and the window.
            if(e.MessageType == MessageEventArgs.MessageTypes.debug)
            {
                logger.addToFile(e.Message);
                showInWindow = false;
            }
            else if (e.MessageType == MessageEventArgs.MessageTypes.warning)
            {
                preMessage = " [!] ";
                logger.addLog(preMessage + e.Message);
            }
            else
            {
                logger.addLog(e.Message);
            }

            if(showInWindow)
            {
                // Queued on the UI dispatcher, because this handler is also called from the worker
                // thread that runs updateMulti.
                Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    logStrings.Add(preMessage + e.Message);
                    TBLogViewer.ScrollToBottom();
                }));
            }

        }

        /*
        * EVENTS
        */

        public event ITypedMessagingObject.MessageEventHandler Message;
        /// <summary>
        /// null messages are dropped before any handler sees them.
        /// </summary>
        public void OnMessage(string theMessage, MessageEventArgs.MessageTypes theType)
        {
            if (theMessage != null)
            {
                Message?.Invoke(this, new MessageEventArgs(theMessage, theType));
            }
        }
        

    }
}
