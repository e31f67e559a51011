using System;
using System.Net;
using System.Net.Mail;

namespace MelsaRia.Icl
{
    /// <summary>
    /// Mails the outcome of an ICL job through the SMTP settings of IclSettings: successes to
    /// SMTP_NotifyTo, errors to SMTP_ErrorTo with a copy to SMTP_AdminTo. Nothing is sent unless
    /// EnableNotifications is set; a mail that can't be sent is logged.
    /// </summary>
    public class Notifier
    {
        private readonly IclSettings _Settings;

        public Notifier(IclSettings settings)
        {
            _Settings = settings;
        }

        public void NotifySuccess(string subject, string body)
        {
            Send(_Settings.SMTP_NotifyTo, null, subject, body);
        }

        public void NotifyError(string subject, string body, string techy)
        {
            Send(_Settings.SMTP_ErrorTo, _Settings.SMTP_AdminTo, subject, body + Environment.NewLine + Environment.NewLine + techy);
        }

        private void Send(string to, string cc, string subject, string body)
        {
            if (!_Settings.EnableNotifications || string.IsNullOrEmpty(to))
            {
                return;
            }
            try
            {
                using (var message = new MailMessage(_Settings.SMTP_From, to, subject, body))
                using (var client = new SmtpClient(_Settings.SMTP_Host, _Settings.SMTP_Port) { EnableSsl = _Settings.SMTP_UseSSL })
                {
                    if (!string.IsNullOrEmpty(cc))
                    {
                        message.CC.Add(cc);
                    }
                    if (!string.IsNullOrEmpty(_Settings.SMTP_Username))
                    {
                        client.Credentials = new NetworkCredential(_Settings.SMTP_Username, _Settings.SMTP_Password);
                    }
                    client.Send(message);
                }
            }
            catch (Exception ex)
            {
                _Settings.Log?.LogErrorMessage(ex, "Unable to send the notification \"" + subject + "\" to " + to);
            }
        }
    }
}
