/*
 * Holds a first and last name in two private fields, filled either by the two-argument constructor
 * or through the properties; the parameterless constructor leaves both null.
 */
using System;

namespace People
{
    public class person
    {
        private string _firstName;
        private string _lastName;

        public person() {
        }

        public person(String firstName, String lastName) {
            _firstName = firstName;
            _lastName = lastName;
        }

        public String FirstName {
            get {
                return _firstName;
            }
            set {
                _firstName = value;
            }
        }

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
