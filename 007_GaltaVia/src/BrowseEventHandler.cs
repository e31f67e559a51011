/*
 * Declares the handler signature for events that carry a BrowseEventArgs.
 */
using System;
using GaltaVia;

public delegate void BrowseEventHandler(Object sender, BrowseEventArgs bea);
