namespace RecMin.Tests;

/// <summary>
/// Drives a modal dialog under Mono without a WinForms Timer: a worker thread posts the step to the UI
/// thread (Control.BeginInvoke) every 100 ms, so it also runs inside any nested modal loop, never re-entered.
/// A click that opens another modal must be posted with BeginInvoke by the step. At the deadline, and
/// in any case when the show returns, every form the test opened is closed, so no modal loop outlives it.
/// </summary>
static class ModalDriver
{
    /// <summary>Runs show (which blocks in a modal loop) while step is called until it returns true.</summary>
    public static void Run(Action show, Func<bool> step, int seconds = 30)
    {
        var before = Application.OpenForms.Cast<Form>().ToList();
        using var pump = new Control();
        pump.CreateControl();
        bool busy = false, finished = false, timedOut = false;
        Exception? failure = null;
        var deadline = DateTime.UtcNow.AddSeconds(seconds);
        void CloseOpened()
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().Except(before).Reverse().ToList())
                try { form.DialogResult = DialogResult.Cancel; form.Close(); } catch (ObjectDisposedException) { }
        }
        void Tick()
        {
            // The deadline is checked also while a step is still running (a modal it opened pumps this tick).
            if (DateTime.UtcNow > deadline) { timedOut = true; CloseOpened(); return; }
            if (busy || finished) return;
            busy = true;
            try { finished = step(); }
            catch (Exception ex) { failure ??= ex; finished = true; CloseOpened(); }
            finally { busy = false; }
        }
        using (var worker = new System.Threading.Timer(_ =>
        {
            try { if (pump.IsHandleCreated && !pump.IsDisposed) pump.BeginInvoke(new Action(Tick)); }
            catch (Exception) { } // the pump is gone: the test has ended
        }, null, 100, 100))
        {
            try { show(); }
            finally { finished = true; CloseOpened(); }
        }
        if (failure != null) throw new InvalidOperationException("A step of the dialog failed", failure);
        Assert.False(timedOut, "The dialog did not finish within " + seconds + " s");
    }

    /// <summary>The first open form of the given kind, or null (a MessageBox is found by its class name).</summary>
    public static Form? Open(string typeName) =>
        Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name.Contains(typeName));

    /// <summary>Answers an open message box; true when there was one.</summary>
    public static bool Answer(DialogResult answer)
    {
        if (Open("MessageBox") is not { } box) return false;
        box.DialogResult = answer;
        return true;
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
