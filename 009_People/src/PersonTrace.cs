/*
 * Stores a first and last name and writes ASP.NET trace entries, through the request context
 * captured at construction, on creation and on each FirstName access.
 */
using System;

namespace People
{
    using System.Web;
    public class PersonTrace
    {
        private string _firstName;
        private string _lastName;
        private HttpContext ctx;

        public PersonTrace() {
            // Needs a current request; otherwise ctx is null and the next line throws.
            this.ctx = HttpContext.Current;
            ctx.Trace.Write("PersonTrace", "New");
        }

        public PersonTrace(String firstName, String lastName)
            : this() {
            _firstName = firstName;
            _lastName = lastName;
        }

        public String FirstName {
            get {
                ctx.Trace.Write("PersonTrace", "FirstName:Get");
                return _firstName;
            }
            set {
                ctx.Trace.Write("PersonTrace", "FirstName:Set");
                _firstName = value;
            }
        }

        /// <summary>
        /// Unlike FirstName, LastName writes no trace entries.
        /// </summary>
        public String LastName {
            get {
                return _lastName;
            }
            set {
                _lastName = value;
            }
        }
    }
}
