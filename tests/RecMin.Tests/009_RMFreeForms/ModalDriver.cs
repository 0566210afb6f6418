namespace RecMin.Tests;

/// <summary>
/// Drives a modal dialog under Mono without a WinForms Timer: a worker thread posts the step to the UI
/// thread (Control.BeginInvoke) every 100 ms, so it also runs inside any nested modal loop, never re-entered.
/// A click that opens another modal must be posted with BeginInvoke by the step. At the deadline, and
/// in any case when the show returns, every form the test opened is closed (disposed if it refuses), so no
/// modal loop outlives it. Mono's WindowsFormsSynchronizationContext posts to the thread that first used
/// WinForms, which is not this test's thread in a whole run, so while the dialog runs the awaits of the
/// program resume through this thread's own pump instead.
/// </summary>
static class ModalDriver
{
    sealed class PumpContext(Control pump) : SynchronizationContext
    {
        public override void Post(SendOrPostCallback d, object? state) => pump.BeginInvoke(d, new[] { state });
        public override void Send(SendOrPostCallback d, object? state) => pump.Invoke(d, new[] { state });
        public override SynchronizationContext CreateCopy() => this;
    }

    /// <summary>
    /// Makes this thread's own pump the synchronization context until disposed. A test calls it before it
    /// creates a form whose constructor already awaits (Run does it for itself otherwise).
    /// </summary>
    public static IDisposable OnThisThread() => new Scope();

    sealed class Scope : IDisposable
    {
        readonly SynchronizationContext? previous = SynchronizationContext.Current;
        readonly bool autoInstall = WindowsFormsSynchronizationContext.AutoInstall;
        public readonly Control Pump = new();
        public Scope()
        {
            Pump.CreateControl();
            WindowsFormsSynchronizationContext.AutoInstall = false;
            SynchronizationContext.SetSynchronizationContext(new PumpContext(Pump));
        }
        public void Dispose()
        {
            SynchronizationContext.SetSynchronizationContext(previous);
            WindowsFormsSynchronizationContext.AutoInstall = autoInstall;
            Pump.Dispose();
        }
    }

    /// <summary>Runs show (which blocks in a modal loop) while step is called until it returns true; state describes a timeout.</summary>
    public static void Run(Action show, Func<bool> step, int seconds = 30, Func<string>? state = null)
    {
        var before = Application.OpenForms.Cast<Form>().ToList();
        using var scope = new Scope();
        var pump = scope.Pump;
        bool busy = false, finished = false, timedOut = false;
        Exception? failure = null;
        string open = "";
        var deadline = DateTime.UtcNow.AddSeconds(seconds);
        void CloseOpened(bool dispose)
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().Except(before).Reverse().ToList())
                try { form.DialogResult = DialogResult.Cancel; form.Close(); if (dispose) form.Dispose(); } catch (ObjectDisposedException) { }
        }
        void Tick()
        {
            // The deadline is checked also while a step is still running (a modal it opened pumps this tick);
            // a form still open 5 s after it (one that refuses to close) is disposed.
            if (DateTime.UtcNow > deadline)
            {
                if (!timedOut) open = string.Join(", ", Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + " \"" + f.Text + "\"")) + "; " + state?.Invoke();
                timedOut = true;
                CloseOpened(DateTime.UtcNow > deadline.AddSeconds(5));
                return;
            }
            if (busy || finished) return;
            busy = true;
            try { finished = step(); }
            catch (Exception ex) { failure ??= ex; finished = true; CloseOpened(false); }
            finally { busy = false; }
        }
        // An exception the program lets out into the message loop fails the test with it.
        ThreadExceptionEventHandler escaped = (_, e) => failure ??= e.Exception;
        Application.ThreadException += escaped;
        bool stop = false;
        var worker = new Thread(() =>
        {
            while (!stop)
            {
                Thread.Sleep(100);
                try { if (!stop && pump.IsHandleCreated && !pump.IsDisposed) pump.BeginInvoke(new Action(Tick)); }
                catch (Exception) { } // the pump is gone: the test has ended
            }
        }) { IsBackground = true };
        worker.Start();
        try { show(); }
        finally
        {
            stop = finished = true;
            CloseOpened(false);
            Application.ThreadException -= escaped;
        }
        if (failure != null) throw new InvalidOperationException("A step of the dialog, or the dialog, failed", failure);
        Assert.False(timedOut, "The dialog did not finish within " + seconds + " s; open: " + open);
    }

    /// <summary>
    /// The first open form of the given kind made on this thread, or null (a MessageBox is found by its class
    /// name); a form another test's thread left open is not this test's.
    /// </summary>
    public static Form? Open(string typeName) =>
        Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && !f.InvokeRequired && f.GetType().Name.Contains(typeName));

    public static int Answered;

    /// <summary>Answers an open message box; true when there was one.</summary>
    public static bool Answer(DialogResult answer)
    {
        if (Open("MessageBox") is not { } box) return false;
        box.DialogResult = answer;
        Answered++;
        return true;
    }

    /// <summary>
    /// Clicks the button again when nothing came of the last click (no message box answered since) within 3 s:
    /// in a whole run under Mono a posted click, or its confirmation, is now and then lost.
    /// </summary>
    public static void ClickAgainWhenLost(Button button, ref DateTime clicked)
    {
        if (DateTime.UtcNow - clicked < TimeSpan.FromSeconds(3) || !button.Enabled) return;
        clicked = DateTime.UtcNow;
        Click(button);
    }

    /// <summary>
    /// Clicks a button after the current step returns, so a modal it opens never runs inside the step; the tab
    /// pages holding it are brought to front first, as a user would (a hidden button takes no click).
    /// </summary>
    public static void Click(Button button)
    {
        for (Control? c = button; c != null; c = c.Parent)
            if (c is TabPage page && page.Parent is TabControl tabs) tabs.SelectedTab = page;
        button.BeginInvoke(new Action(button.PerformClick));
    }
}
