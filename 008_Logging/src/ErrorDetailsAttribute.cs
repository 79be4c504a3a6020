/*
 * Marks an enum member with a description, held by the DescriptionAttribute base, and a ResultKind
 * category that ErrorCodeExtensions reads back by reflection.
 */
using System.ComponentModel;

namespace Logging
{
    public class ErrorDetailsAttribute : DescriptionAttribute
    {
        private ResultKind category;
        public ResultKind Category { get { return category; } private set { category = value; } }

        public ErrorDetailsAttribute()
        {
        }

        public ErrorDetailsAttribute(string description, ResultKind category) : base(description)
        {
            Category = category;
        }
    }
}
