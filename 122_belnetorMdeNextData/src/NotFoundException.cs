/*
 * Exception type signalling that a requested item was not found; it adds no data of its own.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    public class NotFoundException : Exception
    {
        public NotFoundException() 
        {
        }

        public NotFoundException(string message) : base(message)
        {
        }
    }
}
