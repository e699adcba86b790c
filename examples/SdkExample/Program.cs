// Example: open the receivers with a licence file, list them, ask one question and print each
// response as it arrives.
//   mono SdkExample.exe <licence.properties> [seconds]
// The licence file is a properties file with the keys license, checksum and salt.
using System;
using com.garbeno.responsecardsdk;
using com.garbeno.responsecardsdk.presentation;
using com.garbeno.responsecardsdk.question;
using com.garbeno.responsecardsdk.receiver;

/// <summary>
/// Opens the receivers with a licence file, prints each one, then runs one four-choice alpha
/// question for a set number of seconds before stopping it. A new Program instance is passed to the
/// presentation as its listener, so its four interface methods print responses, participant
/// messages and presenter-card commands, and accept every login. An expired or refused licence
/// prints a message and exits with code 1.
/// </summary>
internal sealed class Program : PresentationListener
{
    private static int Main(string[] args)
    {
        string licenceFile = args.Length > 0 ? args[0] : "license.properties";
        // A non-numeric second argument makes int.Parse throw before the licence file is read.
        int seconds = args.Length > 1 ? int.Parse(args[1]) : 30;

        ReceiverManager manager;
        try
        {
            manager = ReceiverManager.getInstance(new java.io.File(licenceFile));
        }
        catch (LicenseExpiredException)
        {
            Console.WriteLine("The licence in " + licenceFile + " has expired.");
            return 1;
        }
        catch (InvalidLicenseException)
        {
            Console.WriteLine("The licence in " + licenceFile + " was refused (missing, unreadable or not valid).");
            return 1;
        }

        // Once the manager is obtained, closeInstance runs in the finally block even if listing
        // the receivers or the presentation throws.
        try
        {
            java.util.List receivers = manager.getAllReceivers();
            Console.WriteLine(receivers.size() + " receiver(s):");
            for (int i = 0; i < receivers.size(); i++)
            {
                Receiver r = (Receiver)receivers.get(i);
                Console.WriteLine("  " + r.getModel() + " id " + r.getId() + ", firmware " + r.getFirmwareVersion() + ", channel " + r.getChannel());
            }

            Presentation presentation = new Presentation();
            presentation.setPresentationSetting(new PresentationSettingBuilder()
                .setPresentationListener(new Program())
                .setReceivers(receivers)
                .build());
            // Alpha type with 4 choices, to match the prompt printed below that asks for answers A
            // to D.
            presentation.setQuestion(new SingleResponseMultipleChoice(MultipleChoiceType.ALPHA, 4));
            presentation.start();
            Console.WriteLine("Question open for " + seconds + " s: answer A to D on the keypads.");
            // The question stays open for seconds * 1000 ms, e.g. 30 s by default, until stop is
            // called.
            System.Threading.Thread.Sleep(seconds * 1000);
            presentation.stop();
        }
        finally
        {
            ReceiverManager.closeInstance();
        }
        return 0;
    }

    public void responseReceivedEvent(Response r)
    {
        Console.WriteLine("Keypad " + r.getDevice().getId() + " answered " + r.getResponse());
    }

    public void participantMessageReceivedEvent(Device d, string message)
    {
        Console.WriteLine("Keypad " + d.getId() + " says: " + message);
    }

    public void presenterCardCommandReceivedEvent(Device d, PresenterCardCommand command)
    {
        Console.WriteLine("Presenter card " + d.getId() + ": " + command.name());
    }

    public bool isValidParticipantLogin(Device d, Participant p)
    {
        // Every participant login is accepted, whatever the device or participant.
        return true;
    }
}
