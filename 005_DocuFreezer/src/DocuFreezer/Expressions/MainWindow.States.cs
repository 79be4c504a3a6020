namespace DocuFreezer
{
    /// <summary>
    /// State of the main window (MainWindow.GetWorkState/SetWorkState). None is the state before
    /// the deferred start-up sets Idle; Terminated is final.
    /// </summary>
    public enum WorkState
    {
        None = 0,
        Idle,
        Loading,
        Running,
        Paused,
        Stopped,
        Terminated,
    }

    /// <summary>
    /// Where the files of one load come from (MainWindow.LoadFiles); files the user named directly
    /// (a drop, the "Add files" dialog or a paste) report mask refusals as non-documents.
    /// </summary>
    public enum LoadSource
    {
        FileNames,
        Folder,
        DraggableList,
        FilesFromClipboard,
        List,
    }

    /// <summary>
    /// Drag gesture state of the file list: Leading after a press on an item, Start otherwise.
    /// </summary>
    public enum DragState
    {
        Start,
        Leading,
    }
}
