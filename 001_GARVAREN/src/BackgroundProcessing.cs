using System;
using System.ComponentModel;
using static SharedCode;
using System.Reflection;

/// <summary>
/// Summary description for BackgroundProcessing
/// </summary>
/// 
/// This class encompasses the BackgroundWorker class in .net.. 
/// This class abstracts a lot of the repeated code in processing and updating the backgroundworker progress bars.
/// By creating this class and handling a lot of the bkgrndWorker stuffs, the UI code becomes highly stream lined and uses less code as a result.
// ** This class is ONLY used in the UI **

public class BackgroundProcessing : INotifyPropertyChanged
{
    public event PropertyChangedEventHandler PropertyChanged;

    protected void OnPropertyChanged(string name)
    {
        PropertyChangedEventHandler handler = PropertyChanged;
        if (handler != null)
        {
            handler(this, new PropertyChangedEventArgs(name));
        }
    }

    /// <summary>
    /// The worker raises ProgressChanged and RunWorkerCompleted on the context that called
    /// RunWorkerAsync. StartProcessing should be called from the UI thread so the refresh handlers
    /// run there.
    /// </summary>
    BackgroundWorker BWorker = new BackgroundWorker();
    IBackgroundWorkerHelper BWorkerHelp;

    #region Bindings
    private string title = "";
    /// <summary>
    /// The binding properties below raise no PropertyChanged themselves. The UI sees new values
    /// only when UpdateUiAllProps runs, at start or after a ReportProgress call.
    /// </summary>
    public string Title
    {
        get { return this.title; }
        set
        {
            this.title = value;
        }
    }

    private string message = "";
    public string Message
    {
        get { return this.message; }
        set
        {
            this.message = value; 
        }
    }

    private bool msgVisible = true;
    public bool MessageIsVisible
    {
        get { return this.msgVisible; }
        set
        {
            this.msgVisible = value;
        }
    }

    private string label = "";
    public string Label
    {
        get { return this.label; }
        set
        {
            this.label = value;
        }
    }

    private bool lblVisible = true;
    public bool LabelIsVisible
    {
        get { return this.lblVisible; }
        set
        {
            this.lblVisible = value;
        }
    }


    /// <summary>
    /// Replacing either progress object through its setter raises no notification, so bound views
    /// keep showing the old instance.
    /// </summary>
    private BackgroundProcessingProgress mainProgress = new BackgroundProcessingProgress();
    public BackgroundProcessingProgress MainProgress
    {
        get {return this.mainProgress;} 
        set {this.mainProgress = value; }
    }

    private BackgroundProcessingProgress secondaryProgress = new BackgroundProcessingProgress();
    public BackgroundProcessingProgress SecondaryProgress
    {
        get { return this.secondaryProgress; }
        set { this.secondaryProgress = value; }
    }

    #endregion
    public BackgroundProcessing(IBackgroundWorkerHelper BackgroundWorkerHelper)
    {
        this.BWorkerHelp = BackgroundWorkerHelper;
        // Required because every Update method calls ReportProgress, which throws
        // InvalidOperationException when this is false.
        this.BWorker.WorkerReportsProgress = true;
        this.BWorker.DoWork += BWorker_DoWork;
        this.BWorker.RunWorkerCompleted += BWorker_RunWorkerCompleted;
        this.BWorker.ProgressChanged += BWorker_ProgressChanged;    
    }

    // ------------------------------------------ Methods
    /// <summary>
    /// Starts the Background Procedure.. Use For first call to initialize the entire bar
    /// Careful not to use this method again if you wish to update the Progress
    /// </summary>
    /// <param name="sTitle">Title to be displayed at the top of the modal window</param>
    /// <param name="sLabel">Working Label</param>
    /// <param name="sMessage">Messages to the User to elaborate on modal information</param>
    /// <param name="MainProcessTotal">Total for the Main Process Progress Bar</param>
    /// <param name="MainProcessLabel">Text to Display in the Main Process Progress Bar</param>
    /// <param name="SecondaryProcessTotal">Total for the Secondary Process Progress Bar</param>
    /// <param name="SecondaryProgressMessage">Text to Display in the Secondary Process Progress Bar</param>
    public void StartProcessing(string sTitle, string sLabel, string sMessage, int MainProcessTotal, string MainProcessLabel, int SecondaryProcessTotal, string SecondaryProgressMessage)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), 
            sTitle + "|" + sLabel + "|" + sMessage + "|" + MainProcessTotal.ToString() + "|" + MainProcessLabel + "|" + SecondaryProcessTotal.ToString() + "|" + SecondaryProgressMessage);
        
        Title = sTitle;        
        // Both counts start at 0. A total of -1 gives an indeterminate bar and a total below -1
        // hides the bar (see BackgroundProcessingProgress.Calculate).
        UpdateAll(sLabel, sMessage, MainProcessTotal, MainProcessLabel, SecondaryProcessTotal, SecondaryProgressMessage);
        // Pushed before the worker starts so the window shows the initial state right away.
        UpdateUiAllProps();
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), sTitle);
        // Throws InvalidOperationException if the worker is still busy from an earlier start. Wait
        // for BackgroundWorker_Completed before calling this again.
        this.BWorker.RunWorkerAsync();
    }

    /// <summary>
    /// Used to update the Display Label
    /// </summary>
    public void UpdateLabel(string sLabel)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), sLabel);
        pUpdateLabel(sLabel);
        // The percentage is ignored. ReportProgress only hands the refresh to
        // BWorker_ProgressChanged on the starting thread, and the values written here are read
        // when that refresh runs.
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), sLabel);
    }

    /// <summary>
    /// Used to update the additional information provided in the Label Area (Below the Working Label)
    /// </summary>
    public void UpdateMessage(string sMessage)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), sMessage);
        pUpdateMessage(sMessage);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), sMessage);
    }

    /// <summary>
    /// Updates the Main Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateMainProgressBar(int iCount)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString());
        // The count is set as given, not added to the previous one, so pass the running position.
        // For example, pass 5 after the fifth item of 10 to get 50.
        this.MainProgress.UpdateValues(iCount);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString());
    }

    /// <summary>
    /// Updates the Main Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateMainProgressBar(int iCount, string sMessage)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + sMessage);
        this.MainProgress.UpdateValues(iCount, sMessage);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + sMessage);
    }

    /// <summary>
    /// Updates the Main Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateMainProgressBar(int iCount, int iTotal)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString());
        this.MainProgress.UpdateValues(iCount, iTotal);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString());
    }

    /// <summary>
    /// Updates the Main Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateMainProgressBar(int iCount, int iTotal, string sMessage)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString() + "|" + sMessage);
        this.MainProgress.UpdateValues(iCount, iTotal, sMessage);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString() + "|" + sMessage);
    }

    /// <summary>
    /// Updates the Secondary Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateSecondaryProgressBar(int iCount)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString());
        this.SecondaryProgress.UpdateValues(iCount);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString());
    }

    /// <summary>
    /// Updates the Secondary Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateSecondaryProgressBar(int iCount, string sMessage)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + sMessage);
        this.SecondaryProgress.UpdateValues(iCount, sMessage);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + sMessage);
    }

    /// <summary>
    /// Updates the Secondary Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateSecondaryProgressBar(int iCount, int iTotal)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString());
        this.SecondaryProgress.UpdateValues(iCount, iTotal);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString());
    }

    /// <summary>
    /// Updates the Secondary Progress bar count value.. Important passes increment this method
    /// </summary>
    public void UpdateSecondaryProgressBar(int iCount, int iTotal, string sMessage)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString() + "|" + sMessage);
        this.SecondaryProgress.UpdateValues(iCount, iTotal, sMessage);
        this.BWorker.ReportProgress(0);
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString() + "|" + sMessage);
    }

    #region Private Methods
    private void UpdateAll(string sLabel, string sMsg, int MainProcessTotal, string MainProcessLabel, int SecondaryProcessTotal, string SecondaryProgressMessage)
    {
        pUpdateLabel(sLabel);
        pUpdateMessage(sMsg);
        this.MainProgress.UpdateValues(0, MainProcessTotal, MainProcessLabel);        
        this.SecondaryProgress.UpdateValues(0, SecondaryProcessTotal, SecondaryProgressMessage);
    }

    private void pUpdateLabel(string sLabel)
    {
        this.Label = sLabel;
        // Only an empty string hides the label; null leaves it visible.
        if (sLabel == "")
        {
            LabelIsVisible = false;
        }
        else
        {
            LabelIsVisible = true;
        }
    }

    private void pUpdateMessage(string sMessage)
    {
        this.Message = sMessage;
        if (sMessage == "")
        {
            MessageIsVisible = false;
        }
        else
        {
            MessageIsVisible = true;
        }
    }

    /// <summary>
    /// Raises change notifications for every bound value at once, because the setters do not. Both
    /// progress objects are refreshed too.
    /// </summary>
    private void UpdateUiAllProps()
    {
        OnPropertyChanged("Title");
        OnPropertyChanged("Label");
        OnPropertyChanged("Message");
        OnPropertyChanged("MessageIsVisible");
        OnPropertyChanged("LabelIsVisible");
        MainProgress.UpdateInterface();
        SecondaryProgress.UpdateInterface();
         
    }
    #endregion

    #region Backgroundoworker Event Handling
    void BWorker_ProgressChanged(object sender, ProgressChangedEventArgs e)
    {
        UpdateUiAllProps();
    }

    /// <summary>
    /// Runs on a thread-pool thread. The helper should reach the UI only through the Update
    /// methods.
    /// </summary>
    void BWorker_DoWork(object sender, DoWorkEventArgs e)
    {        
        BWorkerHelp.BackgroundWorker_MainWork_BackgroundThread();
    }

    /// <summary>
    /// Runs on the starting thread after DoWork ends, whether the work finished normally or threw.
    /// e is passed on to subscribers, who can cast it to RunWorkerCompletedEventArgs to read the
    /// result and error.
    /// </summary>
    void BWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        OnBackgroundWorkerPostEventUiThread(e);  
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
    }

    public event EventHandler BackgroundWorker_Completed;
    void OnBackgroundWorkerPostEventUiThread(EventArgs e)
    {
        EventHandler handler = this.BackgroundWorker_Completed;
        if (handler != null)
        {
            handler(this, e);
        }
    }
    #endregion


}

/// <summary>
/// Child class for helping as a binding object for the progress bar areas..
/// </summary>
public class BackgroundProcessingProgress : INotifyPropertyChanged
{
    #region Binding Properties
    public event PropertyChangedEventHandler PropertyChanged;
    protected void OnPropertyChanged(string name)
    {
        PropertyChangedEventHandler handler = PropertyChanged;
        if (handler != null)
        {
            handler(this, new PropertyChangedEventArgs(name));
        }
    }

    private int count = 0;
    public int Count
    {
        get { return this.count; }
        set
        {
            this.count = value;            
        }
    }

    /// <summary>
    /// Starts at 1. A value of -1 makes the bar indeterminate and anything below -1 hides it.
    /// </summary>
    private int total = 1;
    public int Total
    {
        get { return this.total; }
        set
        {
            this.total = value;            
        }
    }

    private string label = "";
    public string Label
    {
        get { return this.label; }
        set
        {
            this.label = value;            
        }
    }

    /// <summary>
    /// A percentage from 0 to 100, always a whole number because Calculate uses integer division.
    /// </summary>
    private double progress =0;
    public double Progress
    {
        get { return this.progress; }
        set
        {
            this.progress = value;            
        }
    }

    private bool pBarIsVisible = true;
    public bool PBarIsVisible
    {
        get { return this.pBarIsVisible; }
        set
        {
            this.pBarIsVisible = value;            
        }
    }

    private bool lblIsVisible = true;
    public bool LabelIsVisible
    {
        get { return this.lblIsVisible; }
        set
        {
            this.lblIsVisible = value;            
        }
    }

    private bool isIndeterminate = false;
    public bool IsIndeterminate
    {
        get { return this.isIndeterminate; }
        set { this.isIndeterminate = value; }
    }
    #endregion

    #region Public Methods
    /// <summary>
    /// Updates the Count Value
    /// </summary>
    /// <param name="iCount">Count Value to Update</param>
    public void UpdateValues(int iCount)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString());
        // Count is the absolute position, not an increment.
        this.Count = iCount;
        Calculate();
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString());
    }

    /// <summary>
    /// Updates the Count Value and the Total Value
    /// </summary>
    /// <param name="iCount">Count Value to Update</param>
    /// <param name="iTotal">Total Value to Update</param>
    public void UpdateValues(int iCount, int iTotal)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString());
        this.Count = iCount;
        this.Total = iTotal;
        Calculate();
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString());
    }

    /// <summary>
    /// Updates the Count Value and the Label Value
    /// </summary>
    /// <param name="iCount">Count Value to Update</param>
    /// <param name="lbl">Label Value to Update</param>
    public void UpdateValues(int iCount, string lbl)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + lbl);
        this.Count = iCount;
        this.Label = lbl;
        Calculate();
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + lbl);
    }

    /// <summary>
    /// Updates all class members
    /// </summary>
    /// <param name="iCount">Pass Count</param>
    /// <param name="iTotal">Total Pass Count</param>
    /// <param name="lbl">Message to accompany the pass.. EG: "Processing....."</param>
    public void UpdateValues(int iCount, int iTotal, string lbl)
    {
        Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString() + "|" + lbl);
        this.Count = iCount;
        this.Total = iTotal;
        this.Label = lbl;
        Calculate();
        Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), iCount.ToString() + "|" + iTotal.ToString() + "|" + lbl);
    }

    /// <summary>
    /// Calculates and dertermines what to be visible and how to display the progress bar
    /// </summary>
    private void Calculate()
    {
        // A pair that matches none of the branches below, such as Count 5 with Total 0, leaves
        // Progress and the visibility flags as they were.
        if (this.Count > 0 && this.Total > 0)
        {
            //Neither value is 0 and these series of ifs look to determine the correct progress
            IsIndeterminate = false;
            this.PBarIsVisible = true;
            if (this.Count < this.Total)
            {
                // Integer division truncates. For example, Count 3 and Total 7 give 300 / 7 = 42,
                // stored as 42.0 rather than 42.86.
                this.Progress = (this.Count * 100) / this.Total;
            }
            else
            {
                // Capped at 100 once Count reaches or passes Total.
                this.Progress = 100;
            }
        }
        else if (this.Count == 0 && this.Total >= 0)
        {
            // Count 0 with any Total of 0 or more shows an empty, determinate bar.
            IsIndeterminate = false;
            this.PBarIsVisible = true;
            this.Progress = 0;
        }
        else if ((this.Total == -1 || this.Count == -1))
        {
            // A -1 in either value means an unknown amount of work, so the bar is shown animated
            // with no position.
            IsIndeterminate = true;
            this.PBarIsVisible = true;
            this.Progress = 0;
        }
        else if (this.Total < -1 || this.Count < -1)
        {
            // Any value below -1 hides the bar, and with it the label.
            this.Progress = 0;
            IsIndeterminate = false;
            this.PBarIsVisible = false;
        }

        // The label shows only when the bar does and the label is not empty.
        if (this.PBarIsVisible)
        {
            if (this.Label != "")
            {
                this.LabelIsVisible = true;
            }
            else
            {
                this.LabelIsVisible = false;
            }         
        }
        else
        {
            this.LabelIsVisible = false;
        }
    }

    /// <summary>
    /// Call this after UpdateValues for a bound view to see the change. BackgroundProcessing does
    /// so in UpdateUiAllProps.
    /// </summary>
    public void UpdateInterface()
    {
        OnPropertyChanged("Label");
        OnPropertyChanged("Count");
        OnPropertyChanged("Total");
        OnPropertyChanged("Progress");
        OnPropertyChanged("PBarIsVisible");
        OnPropertyChanged("LabelIsVisible");
        OnPropertyChanged("IsIndeterminate");
    }
    #endregion

}
