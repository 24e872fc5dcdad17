# Trend_Lib.r: trend tests of the trend analysis screen. Each takes the values x and their years t
# and returns list(statistic, p.value, slope, change.year, direction) where direction is the sign
# of the trend (or of the step for Pettitt).

# Mann-Kendall S with its tie-corrected variance, normal p-value, and Sen's slope.
mann.kendall <- function(x, t) {
  n <- length(x)
  pairs <- which(upper.tri(matrix(0, n, n)), arr.ind = TRUE)
  i <- pairs[, 1]; j <- pairs[, 2]
  S <- sum(sign(x[j] - x[i]))
  ties <- table(x)
  variance <- (n * (n - 1) * (2 * n + 5) - sum(ties * (ties - 1) * (2 * ties + 5))) / 18
  Z <- if (S > 0) (S - 1) / sqrt(variance) else if (S < 0) (S + 1) / sqrt(variance) else 0
  slope <- median((x[j] - x[i]) / (t[j] - t[i]))
  list(statistic = S, p.value = 2 * (1 - pnorm(abs(Z))), slope = slope, change.year = NA,
       direction = sign(S))
}

# Spearman's rho between the values and time, with its p-value.
spearman <- function(x, t) {
  test <- suppressWarnings(cor.test(t, x, method = "spearman", exact = FALSE))
  list(statistic = unname(test$estimate), p.value = test$p.value, slope = NA, change.year = NA,
       direction = sign(test$estimate))
}

# Cox-Stuart sign test: each value of the first half against its partner in the second half
# (the middle value of an odd series left out); the statistic is the number of increases.
cox.stuart <- function(x, t) {
  half <- floor(length(x) / 2)
  d <- x[(length(x) - half + 1):length(x)] - x[1:half]
  d <- d[d != 0]
  increases <- sum(d > 0)
  p <- if (length(d) == 0) 1 else binom.test(increases, length(d), 0.5)$p.value
  list(statistic = increases, p.value = p, slope = NA, change.year = NA,
       direction = sign(increases - length(d) / 2))
}

# Pettitt's change point: K = max |U(k)|, the change year is the first year after the point.
pettitt <- function(x, t) {
  n <- length(x)
  U <- sapply(1:(n - 1), function(k) sum(sign(outer(x[(k + 1):n], x[1:k], "-"))))
  k <- which.max(abs(U))
  K <- abs(U[k])
  list(statistic = K, p.value = min(1, 2 * exp(-6 * K^2 / (n^3 + n^2))), slope = NA,
       change.year = t[k + 1], direction = sign(mean(x[(k + 1):n]) - mean(x[1:k])))
}

# Least-squares slope of the values against the years, with its p-value.
linear.regression <- function(x, t) {
  fit <- suppressWarnings(summary(lm(x ~ t))$coefficients)
  list(statistic = fit[2, 1], p.value = fit[2, 4], slope = fit[2, 1], change.year = NA,
       direction = sign(fit[2, 1]))
}

trend.test <- function(method, x, t) {
  test <- switch(method, "Mann-Kendall" = mann.kendall, "Spearman's" = spearman,
                 "Cox-Stuart" = cox.stuart, "Pettitt" = pettitt,
                 "Linear Regression" = linear.regression,
                 stop("Unknown trend test: ", method))
  test(x, t)
}

# The verdict at the significance level.
trend.verdict <- function(result, level) {
  if (is.na(result$p.value) || result$p.value >= level || result$direction == 0) "no trend"
  else if (result$direction > 0) "increasing" else "decreasing"
}
