/*
 * Runs a service interactively from a console instead of under the service host. It reads the
 * service's WindowsServiceAttribute, falling back to a default built with an empty string, and
 * calls OnStart. It then loops, prompting with the current choices and passing each typed line to
 * HandleConsoleInput, until that returns false. Finally it calls OnStop and then OnShutdown. Run
 * and HandleConsoleInput share the choice list, which HandleConsoleInput edits to swap Pause and
 * Continue.
 */
namespace Pmg.Service.Framework
{
    using System;
    using System.Collections.Generic;

    public class ConsoleHarness
    {
        private const string CHOICE_Pause = "[P]ause";
        private const string CHOICE_Continue = "[C]ontinue";

        public static void Run(string[] args, IWindowsService service)
        {
            bool running = true;
            WindowsServiceAttribute windowsServiceAttribute =
                ServiceHelper.GetAttribute<WindowsServiceAttribute>(service.GetType()) ??
                new WindowsServiceAttribute(String.Empty);

            service.OnStart(args);

            List<string> listChoices = new List<string>();
            // The attribute flags only shape the prompt; Q still quits when [Q]uit is not shown,
            // because the switch does not check CanShutdown.
            if (windowsServiceAttribute.CanShutdown) listChoices.Add("[Q]uit");
            if (windowsServiceAttribute.CanPauseAndContinue) listChoices.Add(CHOICE_Pause);

            while (running)
            {
                WriteToConsole(ConsoleColor.Yellow, String.Format("{0} : ", (string.Join(", ", listChoices.ToArray()))));
                // The loop ends once a line is "Q" in either case or the input stream ends.
                running = HandleConsoleInput(service, Console.ReadLine(), windowsServiceAttribute.CanPauseAndContinue, ref listChoices);
            }
            service.OnStop();
            service.OnShutdown();
        }

        private static bool HandleConsoleInput(IWindowsService service, string line, bool fCanPauseAndContinue, ref List<string> listChoices)
        {
            // The end of the input (null) ends the harness as Q does.
            bool running = line != null;
            if (line != null)
            {
                switch (line.ToUpper())
                {
                    case "Q":
                        running = false;
                        break;
                    case "P":
                        // Both the attribute flag and the presence of [P]ause are required, so a
                        // second P while already paused is rejected.
                        if (fCanPauseAndContinue && listChoices.Contains(CHOICE_Pause))
                        {
                            service.OnPause();
                            listChoices.Remove(CHOICE_Pause);
                            listChoices.Add(CHOICE_Continue);
                        }
                        else
                        {
                            WriteToConsole(ConsoleColor.Red, "Did not understand that input, try again.");
                        }
                        break;
                    case "C":
                        if (fCanPauseAndContinue && listChoices.Contains(CHOICE_Continue))
                        {
                            service.OnContinue();
                            // Pause is appended after any other choice, so "[Q]uit, [C]ontinue"
                            // becomes "[Q]uit, [P]ause" again.
                            listChoices.Add(CHOICE_Pause);
                            listChoices.Remove(CHOICE_Continue);
                        }
                        else
                        {
                            WriteToConsole(ConsoleColor.Red, "Did not understand that input, try again.");
                        }
                        break;
                    case "1":
                    case "2":
                    case "3":
                    case "4":
                        // Only the exact strings "1" to "4" reach int.Parse, so the parse cannot
                        // fail.
                        service.OnCustomCommand(int.Parse(line));
                        break;
                    default:
                        WriteToConsole(ConsoleColor.Red, "Did not understand that input, try again.");
                        break;
                }
            }
            return running;
        }

        internal static void WriteToConsole(ConsoleColor foregroundColor, string format, params object[] formatArguments)
        {
            ConsoleColor originalColor = Console.ForegroundColor;
            // Flushing before and after the colour change keeps earlier buffered output out of
            // this colour, and restores the previous colour for later output.
            Console.Out.Flush();
            Console.ForegroundColor = foregroundColor;
            Console.WriteLine(format, formatArguments);
            Console.Out.Flush();
            Console.ForegroundColor = originalColor;
        }

    }
}
