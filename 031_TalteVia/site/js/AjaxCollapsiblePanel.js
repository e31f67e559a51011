// The collapsible panel's show/hide buttons post back; nothing more is needed on the client.
