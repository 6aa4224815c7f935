/*
 * Declares an exception type whose two constructors pass straight to Exception.
 */
using System;

namespace belnetor.MdeNext.Data
{
	public class NotFoundException : Exception
	{
		public NotFoundException() : base()
		{
		}

		public NotFoundException(string message) : base(message)
		{
		}
	}
}
