using NbsEventLogger;

/// <summary>
/// The event logger under its other name. VB callers write both <c>QUAVOVEXEventLogger</c> after
/// <c>Imports QuavovexEventLogger</c> (VB finds this global class first, whatever the case) and
/// <c>QuavovexEventLogger.QUAVOVEXEventLogger</c> (the nested class). Both are NBSEventLoggers, so either can be
/// handed to DatabaseSetup; each converts to the other as a view of the same log (same file and lock), so a logger
/// made under one name can be passed where the other is declared.
/// </summary>
public class QuavovexEventLogger : NBSEventLogger
{
    public QuavovexEventLogger(string path, string name, bool append) : base(path, name, append) { }

    private QuavovexEventLogger(NBSEventLogger other) : base(other) { }

    public class QUAVOVEXEventLogger : NBSEventLogger
    {
        public QUAVOVEXEventLogger(string path, string name, bool append) : base(path, name, append) { }

        private QUAVOVEXEventLogger(NBSEventLogger other) : base(other) { }

        public static implicit operator QUAVOVEXEventLogger(QuavovexEventLogger logger)
        {
            return logger == null ? null : new QUAVOVEXEventLogger(logger);
        }

        public static implicit operator QuavovexEventLogger(QUAVOVEXEventLogger logger)
        {
            return logger == null ? null : new QuavovexEventLogger(logger);
        }
    }
}
