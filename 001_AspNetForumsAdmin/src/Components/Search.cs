using System;

namespace AspNetForums.Components {
  public class Search {
    // How often the word stands in the body, against the body's word count, plus one when it
    // also stands in the subject.
    public static double CalculateWordRank(Word word, Post post, int totalBodyWords) {
      double rank = totalBodyWords > 0 ? (double)word.Occurrences / totalBodyWords : 0;
      if (post.Subject != null && Array.Exists(post.Subject.Split(' '), w => string.Equals(w, word.Name, StringComparison.OrdinalIgnoreCase)))
        rank += 1;
      return rank;
    }
  }
}
