/*
 * Exercises the ixvarel argument parser, the domain and email name checks, and the pure path
 * arithmetic and argument checks of FileUtils. Each test builds its inputs inline and asserts on
 * return values or on the exception type thrown, so no state is shared between tests and they can
 * run in any order.
 */
using System;
using Xunit;

namespace ixvarel.Tests
{
	public class CmdArgsParserTests
	{
		[Fact]
		public void SplitsEachArgumentAtTheFirstEquals()
		{
			// Five raw arguments give five entries. A word with no '=' is stored as a name with a
			// null value, and "x=a=b" splits only at the first '=' into name x and value a=b.
			CmdArgsParser args = new CmdArgsParser(new[] { "tool", "dump", "name=val", "x=a=b", "=y" });
			Assert.Equal(5, args.Count);
			Assert.Equal("tool", args[0]);
			Assert.Equal("val", args["name"]);
			Assert.Equal("a=b", args["x"]);
			// A bare word is present but maps to null, unlike an unknown name, which throws when
			// read.
			Assert.Null(args["dump"]);
			Assert.True(args.Contains("=y"));
			// Index counts from zero over all raw arguments, so x, the fourth argument, sits at 3.
			Assert.Equal(3, args.Index("x"));
		}

		[Fact]
		public void SetNamesNamesThePositionalArgumentsAfterTheUtility()
		{
			CmdArgsParser args = new CmdArgsParser(new[] { "util", "src", "dst" });
			// Names are assigned to positions starting after index 0, so from takes src and to
			// takes dst. The third name has no argument left to take and is still registered with
			// null.
			args.setNames(new[] { "from", "to", "extra" });
			Assert.Equal("src", args["from"]);
			Assert.Equal("dst", args["to"]);
			Assert.True(args.Contains("extra"));
			Assert.Null(args["extra"]);
		}

		[Fact]
		public void RefusesRepeatedAndUnknownNames()
		{
			// A repeated name throws ApplicationException at construction. An unknown name fails
			// only when it is read, and then with a plain Exception.
			Assert.Equal("Duplicate parameter a",
				Assert.Throws<ApplicationException>(() => new CmdArgsParser(new[] { "a=1", "a=2" })).Message);
			CmdArgsParser args = new CmdArgsParser(new[] { "a=1" });
			Assert.Equal("Missing expected parameter b", Assert.Throws<Exception>(() => args["b"]).Message);
		}
	}

	public class NameRulesTests
	{
		[Fact]
		public void DomainNamesNeedTwoLettersDigitsHyphenLabels()
		{
			// Each dot-separated label must start and end with a letter or digit, may hold hyphens
			// inside, and may be at most 63 characters. A single label such as localhost is
			// refused.
			Assert.True(NameRules.IsCorrectDomainName("example.com"));
			Assert.True(NameRules.IsCorrectDomainName("a.b-c.d1"));
			Assert.False(NameRules.IsCorrectDomainName("localhost"));
			Assert.False(NameRules.IsCorrectDomainName("-ab.com"));
			Assert.False(NameRules.IsCorrectDomainName("ab-.com"));
			Assert.False(NameRules.IsCorrectDomainName("a_b.com"));
			Assert.False(NameRules.IsCorrectDomainName(new string('a', 64) + ".com"));
		}

		[Fact]
		public void EmailNamesCheckTheLocalPartAndAnyDomain()
		{
			// A bare local part with no @ passes, with underscores and an inner dot allowed. Once
			// an @ is present, the part after it must also pass the domain rule, which is why
			// user@localhost fails.
			Assert.True(NameRules.IsCorrectEmailName("to_my_e_mail.55"));
			Assert.True(NameRules.IsCorrectEmailName("user+tag@example.com"));
			Assert.False(NameRules.IsCorrectEmailName("user@localhost"));
			// Dots may not lead, trail or repeat in the local part.
			Assert.False(NameRules.IsCorrectEmailName(".user"));
			Assert.False(NameRules.IsCorrectEmailName("a..b"));
			Assert.False(NameRules.IsCorrectEmailName("a."));
		}

		[Fact]
		public void ValidEmailsEndInALetterTldOrABracketedAddress()
		{
			// a@example fails because the domain needs a dot and a letter top-level part. A
			// bracketed IPv4 address is accepted in place of a domain.
			Assert.True(NameRules.IsValidEmail("john.doe@mail.example.com"));
			Assert.True(NameRules.IsValidEmail("a@[10.0.0.1]"));
			Assert.False(NameRules.IsValidEmail("a@example"));
			Assert.False(NameRules.IsValidEmail("a b@example.com"));
		}

		[Fact]
		public void NullOrEmptyNamesAreRefused()
		{
			// For each of the three checks, null gives ArgumentNullException and an empty string
			// gives ArgumentException.
			Assert.Throws<ArgumentNullException>(() => NameRules.IsCorrectDomainName(null));
			Assert.Throws<ArgumentException>(() => NameRules.IsCorrectDomainName(""));
			Assert.Throws<ArgumentNullException>(() => NameRules.IsCorrectEmailName(null));
			Assert.Throws<ArgumentException>(() => NameRules.IsCorrectEmailName(""));
			Assert.Throws<ArgumentNullException>(() => NameRules.IsValidEmail(null));
			Assert.Throws<ArgumentException>(() => NameRules.IsValidEmail(""));
		}
	}

	// Everything else in FileUtils calls kernel32; only the path arithmetic and the argument checks run here.
	public class FileUtilsTests
	{
		/// <summary>
		/// Original is treated as a folder, so /srv/a/b needs one ../ to reach /srv/a, then c/d.
		/// Case and trailing slashes are ignored. With no shared leading folder, the path comes
		/// back unchanged.
		/// </summary>
		[Theory]
		[InlineData("/srv/a/b", "/srv/a/c/d", "../c/d")]
		[InlineData("/srv/A/", "/srv/a/x/", "x")]
		[InlineData("srv/a", "tmp/b", "tmp/b")]
		public void RelativePathClimbsOutOfTheOriginal(string original, string path, string expected)
		{
			Assert.Equal(expected, FileUtils.ReletivePath(original, path));
		}

		[Fact]
		public void EmptyPathsAreRefusedBeforeTheSystemIsCalled()
		{
			Assert.Throws<ArgumentNullException>(() => FileUtils.IsFileExists(null));
			Assert.Throws<ArgumentException>(() => FileUtils.CopyFile("", "b"));
			Assert.Throws<ArgumentNullException>(() => FileUtils.MoveFile("a", null));
			Assert.Throws<ArgumentException>(() => FileUtils.GetFiles(""));
			Assert.Throws<ArgumentNullException>(() => FileUtils.CreateDirectory(null));
			Assert.Throws<ArgumentException>(() => FileUtils.RemoveDirectory("", true));
		}
	}
}
