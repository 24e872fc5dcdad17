# preliminary_analysis_functions.r: checks on station data shared by the data spatialization and
# data filling screens.

# The rows of values (a table with a Date column) from start to end; NA means the series' own
# start or end. Stops when the series hold no date in that period.
select.period <- function(values, start, end) {
  first <- min(values$Date)
  last <- max(values$Date)
  if (is.na(start)) start <- first
  if (is.na(end)) end <- last
  kept <- values[values$Date >= start & values$Date <= end, , drop = FALSE]
  if (nrow(kept) == 0) stop("No values from ", format(start), " to ", format(end),
                            ": the series run from ", format(first), " to ", format(last))
  kept
}

# TRUE where a value is missing or outside the range of bounds.
value.errors <- function(x, bounds = c(-Inf, Inf)) {
  is.na(x) | x < min(bounds) | x > max(bounds)
}
