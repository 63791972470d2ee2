using System;
using System.Collections.Generic;

namespace HelmMigrator.Compatibility
{
    /// <summary>
    /// One object of the checked server (the server itself, a reseller, a user, a package or a domain)
    /// with its own issues; the objects it holds are its sub-reports.
    /// </summary>
    public class Report
    {
        public Report(String target)
        {
            Target = target;
            Issues = new List<Issue>();
            SubReports = new List<Report>();
        }

        public String Target { get; private set; }

        public List<Issue> Issues { get; private set; }

        public List<Report> SubReports { get; private set; }
    }

    public enum IssueSeverity
    {
        Error,
        Warning,
        Information
    }

    /// <summary>
    /// What stands in the way of migrating an object. The id is the issue's anchor in the help text.
    /// </summary>
    public class Issue
    {
        public Issue(String id, String description, String action, IssueSeverity severity)
        {
            Id = id;
            Description = description;
            Action = action;
            Severity = severity;
        }

        public String Id { get; private set; }

        public String Description { get; private set; }

        public String Action { get; private set; }

        public IssueSeverity Severity { get; private set; }
    }

    /// <summary>
    /// The check could not read the server at all; the message says why.
    /// </summary>
    public class FatalErrorException : Exception
    {
        public FatalErrorException(String message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
