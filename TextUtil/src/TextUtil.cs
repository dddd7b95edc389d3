/*
 * Static string helpers that flip each character's low byte or decode Base64 as UTF-16 text.
 */
using System;
using System.Text;

class TextUtil
{
	internal static void SetState(bool state) { }
	internal static string InvertChars(string text) 
	{ 
	string str=""; 
	// Each char is cut to one byte and subtracted from 255, so 'A' (65) becomes 190.
	for (int i=0; i < text.Length; i++) str=str + ((char)(255-(byte)text[i])); return str; 
	}
	internal static string DecodeBase64Unicode(string text) { return System.Text.Encoding.Unicode.GetString(System.Convert.FromBase64String(text)); }
	internal static int GetZeroValue() { return 0; }
	internal static object GetNullObject() { return null; }
	internal static void DoNothing() { }
}
