/*
 * An exception tagged with a ForumExceptionType; when no message is given, the type's name becomes
 * the message.
 */
using System;

namespace AspNetForums.Components {
  public class ForumException : Exception {
    public readonly ForumExceptionType ExceptionType;

    public ForumException(ForumExceptionType type, string message = null, Exception inner = null) : base(message ?? type.ToString(), inner) {
      ExceptionType = type;
    }
  }
}
