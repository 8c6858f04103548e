using System;

/// <summary>What a child form tells its parent: a message, the batch (database) it concerns and, for a
/// deactivated loop, the loop's ID.</summary>
public class ChildFormEventArgs : EventArgs
{
    public ChildFormEventArgs(string message)
    {
        Message = message;
    }

    public string Message { get; private set; }
    public string BatchName { get; set; }
    public decimal X { get; set; }
}
