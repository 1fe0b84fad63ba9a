/*
 * Tries each of nine common sample rates at 16-bit mono on every wave-in and wave-out device,
 * printing which ones open. Input devices are tested by briefly starting and stopping a recording,
 * and output devices by initializing playback from a silence source. Each attempt creates and
 * disposes its own device object.
 */
using System;
using NAudio.Wave;

public class AudioFormatChecker
{
    public static void PrintSupportedFormats()
    {
        Console.WriteLine("Supported audio input formats:");

        // Check for each input device
        for (int i = 0; i < WaveIn.DeviceCount; i++)
        {
            var capabilities = WaveIn.GetCapabilities(i);
            Console.WriteLine($"\nDevice {i}: {capabilities.ProductName}");

            // Try common sample rates
            int[] sampleRates = new[] { 8000, 11025, 16000, 22050, 32000, 44100, 48000, 96000, 192000 };
            foreach (int rate in sampleRates)
            {
                try
                {
                    using var waveIn = new WaveInEvent();
                    waveIn.DeviceNumber = i;
                    // Bit depth and channel count stay fixed, so only the rate varies between
                    // attempts.
                    waveIn.WaveFormat = new WaveFormat(rate, 16, 1);
                    
                    // Try to start recording to check if format is supported
                    waveIn.StartRecording();
                    // Stopping at once means no captured data is handled; success only shows the
                    // device accepted the format.
                    waveIn.StopRecording();
                    
                    Console.WriteLine($"  Supported: {rate} Hz");
                }
                catch
                {
                    // Any exception counts as unsupported, not only a format mismatch.
                    Console.WriteLine($"  Not supported: {rate} Hz");
                }
            }
        }

        Console.WriteLine("\nSupported audio output formats:");

        // Check for each output device
        for (int i = 0; i < WaveOut.DeviceCount; i++)
        {
            var capabilities = WaveOut.GetCapabilities(i);
            Console.WriteLine($"\nDevice {i}: {capabilities.ProductName}");

            // Try common sample rates
            int[] sampleRates = new[] { 8000, 11025, 16000, 22050, 32000, 44100, 48000, 96000, 192000 };
            foreach (int rate in sampleRates)
            {
                try
                {
                    using var waveOut = new WaveOutEvent();
                    waveOut.DeviceNumber = i;
                    // Init without Play is the test: a rejected format throws here, so no sound is
                    // output.
                    waveOut.Init(new SilenceProvider(new WaveFormat(rate, 16, 1)));
                    
                    Console.WriteLine($"  Supported: {rate} Hz");
                }
                catch
                {
                    Console.WriteLine($"  Not supported: {rate} Hz");
                }
            }
        }
    }
}
