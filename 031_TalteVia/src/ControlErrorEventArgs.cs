/*
 * Event data carrying an error message and an optional exception, each settable through a
 * constructor or its property.
 */
using System;

public class ControlErrorEventArgs : EventArgs
{
	/// <summary>
	/// Leaves Message and Exception both null until set.
	/// </summary>
	public ControlErrorEventArgs()
	{
	}

	public ControlErrorEventArgs(string message)
	{
		Message = message;
	}

	public ControlErrorEventArgs(Exception exception, string message)
	{
		Message = message;
		Exception = exception;
	}

	public string Message { get; set; }
	public Exception Exception { get; set; }
}
